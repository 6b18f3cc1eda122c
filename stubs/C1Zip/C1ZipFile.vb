' Stand-in for ComponentOne's zip library (C1.C1Zip): the members GenerateCatI calls, handing on
' to .NET's own System.IO.Compression to write a real zip archive.
Imports System.IO
Imports System.IO.Compression

Public Class C1ZipFile
    Private ReadOnly archive As ZipArchive

    ''' <summary>Opens the archive at fileName; create makes a new, empty one in its place.</summary>
    Public Sub New(ByVal fileName As String, ByVal create As Boolean)
        If create Then File.Delete(fileName)
        archive = ZipFile.Open(fileName, If(create, ZipArchiveMode.Create, ZipArchiveMode.Update))
        Entries = New C1ZipEntryCollection(archive)
    End Sub

    Public ReadOnly Property Entries As C1ZipEntryCollection

    Public Sub Close()
        archive.Dispose()
    End Sub
End Class

Public Class C1ZipEntryCollection
    Private ReadOnly archive As ZipArchive

    Friend Sub New(ByVal archive As ZipArchive)
        Me.archive = archive
    End Sub

    ''' <summary>Adds the file as an entry named by its file name, with either kind of slash.</summary>
    Public Sub Add(ByVal fileName As String)
        archive.CreateEntryFromFile(fileName, fileName.Substring(fileName.LastIndexOfAny({"\"c, "/"c}) + 1))
    End Sub
End Class
