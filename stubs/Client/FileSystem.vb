' Stand-in for the client SDK's TelbeFen.Mediaplus.Client.Plugin.Base.Component: copying the
' exercise's practice files, emptying a folder and extracting an archive, on real files.
Imports System.IO.Compression

Namespace Global.TelbeFen.Mediaplus.Client.Plugin.Base.Component

    ''' <summary>One file to copy: its name in the source folder and in the destination folder.</summary>
    Public Class FileInfos
        Public Property SourceName As String
        Public Property DestinationName As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal sourceName As String, ByVal destinationName As String)
            Me.SourceName = sourceName
            Me.DestinationName = destinationName
        End Sub
    End Class

    ''' <summary>The files to copy from one folder to another.</summary>
    Public Class FolderInfos
        Public Property SourceFolder As String
        Public Property DestinationFolder As String
        Public ReadOnly Property FileInfosList As New List(Of FileInfos)
    End Class

    Public Module FileSystem

        ''' <summary>
        ''' Copies every file of the list from the source folder to the destination folder, which is
        ''' created when missing, replacing an existing file. The copy is finished on return, whether
        ''' the caller asks to wait for it or not.
        ''' </summary>
        Public Sub FileCopy(ByVal folderInfos As FolderInfos, Optional ByVal wait As Boolean = False)
            Directory.CreateDirectory(folderInfos.DestinationFolder)
            For Each fi As FileInfos In folderInfos.FileInfosList
                If String.IsNullOrEmpty(fi.SourceName) Then Continue For
                Dim destination As String = Path.Combine(folderInfos.DestinationFolder, If(String.IsNullOrEmpty(fi.DestinationName), fi.SourceName, fi.DestinationName))
                If File.Exists(destination) Then File.SetAttributes(destination, FileAttributes.Normal)
                File.Copy(Path.Combine(folderInfos.SourceFolder, fi.SourceName), destination, True)
            Next
        End Sub

        ''' <summary>Deletes everything the folder holds; the folder itself stays.</summary>
        Public Sub EmptyTheFolder(ByVal folder As String)
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return
            For Each f As String In Directory.GetFiles(folder)
                File.SetAttributes(f, FileAttributes.Normal)
                File.Delete(f)
            Next
            For Each d As String In Directory.GetDirectories(folder)
                Directory.Delete(d, True)
            Next
        End Sub

        ''' <summary>Extracts a zip archive into the folder, replacing existing files unless overwrite is False.</summary>
        Public Sub ExtractFile(ByVal archive As String, ByVal destinationFolder As String, Optional ByVal overwrite As Boolean = True)
            Directory.CreateDirectory(destinationFolder)
            Using zip As ZipArchive = ZipFile.OpenRead(archive)
                For Each entry As ZipArchiveEntry In zip.Entries
                    Dim target As String = Path.Combine(destinationFolder, entry.FullName)
                    If String.IsNullOrEmpty(entry.Name) Then
                        Directory.CreateDirectory(target)
                    ElseIf overwrite OrElse Not File.Exists(target) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        entry.ExtractToFile(target, True)
                    End If
                Next
            End Using
        End Sub

    End Module

End Namespace
