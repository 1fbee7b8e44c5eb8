' Stand-in for the commercial C1.C1Zip component (not served here): only the members that
' frmSync.ZipFolder calls, handing the work on to System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

Public Class C1ZipFile
    Friend Archive As ZipArchive
    Public ReadOnly Entries As New C1ZipEntryCollection(Me)

    ''' <summary>Starts a new zip file at the path.</summary>
    Public Sub Create(ByVal sPath As String)
        Close()
        Archive = ZipFile.Open(sPath, ZipArchiveMode.Create)
    End Sub

    ''' <summary>Finishes the zip file.</summary>
    Public Sub Close()
        If Archive Is Nothing Then Exit Sub
        Archive.Dispose()
        Archive = Nothing
    End Sub
End Class

Public Class C1ZipEntryCollection
    Private ReadOnly _owner As C1ZipFile

    Friend Sub New(ByVal owner As C1ZipFile)
        _owner = owner
    End Sub

    ''' <summary>Stores the file under its own name.</summary>
    Public Sub Add(ByVal sFile As String)
        _owner.Archive.CreateEntryFromFile(sFile, Path.GetFileName(sFile))
    End Sub
End Class
