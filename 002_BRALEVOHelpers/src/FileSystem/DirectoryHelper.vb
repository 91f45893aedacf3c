' Sums the byte lengths of the files in a folder, counting either only the files directly in it or
' also those in every nested folder, by listing the file paths and reading each file's length.
Namespace FileSystem
Public Module DirectoryHelper
    ''' <summary>
    ''' Only reports folder size at topdirectory
    ''' </summary>
    Public Function GetFolderSize(ByVal dPath As String) As Long

        Dim totalSize As Long = 0

        For Each fName In IO.Directory.GetFiles(dPath, "*.*", IO.SearchOption.TopDirectoryOnly)

            Dim fInfo As New IO.FileInfo(fName)

            totalSize += fInfo.Length

        Next

        Return totalSize

    End Function


    Public Function GetFolderSizeIncludingSubFolders(ByVal dPath As String) As Long

        Dim totalSize As Long = 0

        ' AllDirectories walks every nested folder, so files at any depth are added to the total.
        For Each fName In IO.Directory.GetFiles(dPath, "*.*", IO.SearchOption.AllDirectories)

            Dim fInfo As New IO.FileInfo(fName)

            totalSize += fInfo.Length

        Next

        Return totalSize

    End Function


End Module
End Namespace
