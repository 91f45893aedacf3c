' Builds names that a caller's test accepts by adding a counter, checks whether a path is free,
' and swaps characters in file names. MakeUniquePath and MakeUnique call themselves with the
' counter raised by one until the validator returns True. MakeFilePathUnique passes MakeUniquePath
' a File.Exists test.
Imports System.IO

Public Module Paths

    Public Function MakeUniquePath(inp As String, UniqueValidator As Func(Of String, Boolean), Optional joinerPrefix As String = "_", Optional joinerSuffix As String = "", Optional lastCount As Integer? = Nothing) As String
        Dim concatted As String
        ' Nothing counts as False, so the first try is inp unchanged and retries start at 1: if
        ' "a.txt" and "a_1.txt" are taken, the result is "a_2.txt".
        If lastCount Then
            Dim ext As String = Path.GetExtension(inp)
            Dim noext As String = inp

            If ext <> "" Then
                ' The cut starts at the last occurrence of the extension, so "report.v1.txt"
                ' becomes "report.v1" and the counter goes before ".txt".
                noext = inp.Remove(inp.LastIndexOf(ext))
            End If

            concatted = noext & joinerPrefix & lastCount.ToString & joinerSuffix & ext
        Else
            concatted = inp
        End If

        If UniqueValidator(concatted) Then
            Return concatted
        Else
            If lastCount Then
                lastCount += 1
            Else
                lastCount = 1
            End If
            ' Each rejected candidate adds one stack frame, and the loop ends only when the
            ' validator accepts a name.
            Return MakeUniquePath(inp, UniqueValidator, joinerPrefix, joinerSuffix, lastCount)
        End If
    End Function

    Public Function MakeUnique(inp As String, UniqueValidator As Func(Of String, Boolean), Optional joinerPrefix As String = "_", Optional joinerSuffix As String = "", Optional lastCount As Integer? = Nothing) As String
        Dim concatted As String
        If lastCount Then
            concatted = inp & joinerPrefix & lastCount.ToString & joinerSuffix
        Else
            concatted = inp
        End If

        If UniqueValidator(concatted) Then
            Return concatted
        Else
            If lastCount Then
                lastCount += 1
            Else
                lastCount = 1
            End If
            Return MakeUnique(inp, UniqueValidator, joinerPrefix, joinerSuffix, lastCount)
        End If
    End Function

    Function IsPathAvailable(path As String) As Boolean
        Try
            ' True only when neither a file nor a directory has this path; any exception counts as
            ' not available.
            If Not File.Exists(path) And Not Directory.Exists(path) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function MakeFilePathUnique(path As String) As String
        If File.Exists(path) Then
            ' Only files are tested, so a directory with the candidate name does not count as
            ' taken.
            path = MakeUniquePath(path, Function(pathtotest) Not File.Exists(pathtotest))
        End If
        Return path
    End Function

    Function ToSafeFileName(ByVal fileName As String) As String ' Replaces spaces, slashes, etc to create a valid filename. 
        fileName = fileName.Replace("/", "_") ' Slash in IE 6, not in IE 7 
        fileName = fileName.Replace("\", "_") ' Backslash in IE 6, not in IE 7 
        fileName = fileName.Replace(" ", "_") ' Space in both browsers. Or for other reliability reasons, this could be replaced by just removing the space instead of replacing with an underscore. 
        ' Ampersands become underscores as well.
        fileName = fileName.Replace("&", "_")
        Return fileName
    End Function

End Module
