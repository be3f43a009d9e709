' Stand-in for the Windows Shell's automation objects (the COM interop Shell32: Shell, Folder,
' FolderItems): they are not on this machine. A folder is a directory or, as in Explorer, a .zip
' file; copying a zip folder's items extracts them through System.IO.Compression. Only the members
' the add-in calls.
Imports System.IO
Imports System.IO.Compression

Namespace Shell32

    Public Class Shell
        ''' <summary>The folder at the path (a directory or a .zip file); Nothing when there is none.</summary>
        Public Function [NameSpace](vDir As Object) As Folder
            Dim p As String = Folder.LocalPath(CStr(vDir))
            If Directory.Exists(p) Then Return New Folder(p, False)
            If File.Exists(p) AndAlso p.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then Return New Folder(p, True)
            Return Nothing
        End Function
    End Class

    Public Class Folder
        Friend ReadOnly Path As String
        Friend ReadOnly IsZip As Boolean

        Friend Sub New(path As String, isZip As Boolean)
            Me.Path = path
            Me.IsZip = isZip
        End Sub

        ''' <summary>Windows paths use "\"; this file system wants its own separator.</summary>
        Friend Shared Function LocalPath(p As String) As String
            Return p.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        ''' <summary>The folder's top-level items.</summary>
        Public ReadOnly Property Items As FolderItems
            Get
                Return New FolderItems(Me)
            End Get
        End Property

        ''' <summary>
        ''' Copies the items into this folder: a zip folder's entries are extracted with their
        ''' subfolders, a directory's files and subfolders are copied. Existing files are replaced
        ''' (the options, such as 4 for no progress dialog, only concern the Shell's dialogs).
        ''' </summary>
        Public Sub CopyHere(vItem As Object, Optional vOptions As Object = Nothing)
            Dim source As Folder = DirectCast(vItem, FolderItems).Folder
            If source.IsZip Then
                Dim root As String = IO.Path.GetFullPath(Path) & IO.Path.DirectorySeparatorChar
                Using zip = ZipFile.OpenRead(source.Path)
                    For Each entry In zip.Entries
                        Dim target As String = IO.Path.GetFullPath(IO.Path.Combine(root, LocalPath(entry.FullName)))
                        If Not target.StartsWith(root, StringComparison.Ordinal) Then Continue For
                        If entry.FullName.EndsWith("/") OrElse entry.FullName.EndsWith("\") Then
                            Directory.CreateDirectory(target)
                        Else
                            Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
                            entry.ExtractToFile(target, True)
                        End If
                    Next
                End Using
            Else
                CopyDirectory(source.Path, Path)
            End If
        End Sub

        Private Shared Sub CopyDirectory(fromDir As String, toDir As String)
            Directory.CreateDirectory(toDir)
            For Each f In Directory.GetFiles(fromDir)
                File.Copy(f, IO.Path.Combine(toDir, IO.Path.GetFileName(f)), True)
            Next
            For Each d In Directory.GetDirectories(fromDir)
                CopyDirectory(d, IO.Path.Combine(toDir, IO.Path.GetFileName(d)))
            Next
        End Sub
    End Class

    ''' <summary>The items of a folder, handed to CopyHere.</summary>
    Public Class FolderItems
        Friend ReadOnly Folder As Folder

        Friend Sub New(folder As Folder)
            Me.Folder = folder
        End Sub
    End Class
End Namespace
