' Stand-in for EACompression.ZipArchive (a commercial zip component, not to be had): standard zip
' files through System.IO.Compression.ZipArchive. Every call works on the file at once, so an
' archive needs no save or close step.
Imports System.IO
Imports System.IO.Compression

Namespace Global.EACompression
    Public Class ZipArchive
        Private myFileName As String

        ' The licence key of the real component; this stand-in needs none.
        Public Sub New(ByVal licenseKey As String)
        End Sub

        ''' <summary>Starts a new, empty zip file (an existing one is kept unless overwrite is set).</summary>
        Public Sub Create(ByVal fileName As String, ByVal overwrite As Boolean)
            myFileName = fileName
            If overwrite OrElse Not File.Exists(fileName) Then
                Using zip As New System.IO.Compression.ZipArchive(New FileStream(fileName, FileMode.Create), ZipArchiveMode.Create)
                End Using
            End If
        End Sub

        ''' <summary>Opens an existing zip file.</summary>
        Public Sub Load(ByVal fileName As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Zip file not found", fileName)
            myFileName = fileName
        End Sub

        ''' <summary>Adds one file under its own name.</summary>
        Public Sub AddFile(ByVal fileName As String)
            Using zip As System.IO.Compression.ZipArchive = OpenForUpdate()
                AddEntry(zip, fileName, Path.GetFileName(fileName))
            End Using
        End Sub

        ''' <summary>Adds the files of a folder and all its subfolders, named relative to the folder.</summary>
        Public Sub AddDirectory(ByVal folderName As String)
            Dim root As String = Path.GetFullPath(folderName).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Using zip As System.IO.Compression.ZipArchive = OpenForUpdate()
                For Each dir As String In Directory.GetDirectories(root, "*", SearchOption.AllDirectories)
                    zip.CreateEntry(dir.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c) & "/")
                Next
                For Each f As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
                    AddEntry(zip, f, f.Substring(root.Length).Replace(Path.DirectorySeparatorChar, "/"c))
                Next
            End Using
        End Sub

        ''' <summary>Extracts every entry below the target folder, keeping the folders.</summary>
        Public Sub ExtractAll(ByVal targetFolder As String)
            Using zip As New System.IO.Compression.ZipArchive(File.OpenRead(myFileName), ZipArchiveMode.Read)
                For Each entry As ZipArchiveEntry In zip.Entries
                    Dim target As String = Path.Combine(targetFolder, entry.FullName.Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar))
                    If entry.FullName.EndsWith("/") Then
                        Directory.CreateDirectory(target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(target))
                        Using input As Stream = entry.Open(), output As Stream = File.Create(target)
                            input.CopyTo(output)
                        End Using
                    End If
                Next
            End Using
        End Sub

        Private Function OpenForUpdate() As System.IO.Compression.ZipArchive
            Return New System.IO.Compression.ZipArchive(New FileStream(myFileName, FileMode.Open, FileAccess.ReadWrite), ZipArchiveMode.Update)
        End Function

        Private Shared Sub AddEntry(ByVal zip As System.IO.Compression.ZipArchive, ByVal fileName As String, ByVal entryName As String)
            Using input As Stream = File.OpenRead(fileName), output As Stream = zip.CreateEntry(entryName).Open()
                input.CopyTo(output)
            End Using
        End Sub
    End Class
End Namespace
