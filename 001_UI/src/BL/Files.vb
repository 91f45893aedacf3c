' Keeps uploaded files as rows of the FileUploads table and reads or deletes them by file ID. Each
' SaveFile overload normalizes the section, asks GetStorageModeBySection for a mode, and sends
' database-bound saves to a private SaveToDatabase that fills the column dictionary and inserts
' it. The reference overload saves the file first, then inserts a link row holding the new ID into
' a table the caller names. GetFile and GetFiles hand back open readers that the caller must
' dispose.
Namespace BL
Public Module Files

    Public Enum StorageModes
        [Default]
        Database
        FileSystem
    End Enum

    Public Function GetFile(FileID As Integer) As IDataReader
        Dim Source As String = "SELECT * from FileUploads WHERE FileID = @FileID"
        Dim ParameterValues As New Dictionary(Of String, Object)
        ParameterValues.Add("FileID", FileID)

        Return Core.DDA.SelectData(Source, ParameterValues)
    End Function

    Public Function DeleteFile(FileID As Integer) As Integer
        Dim FilePath As String = ""
        Dim dataReader As IDataReader = GetFile(FileID)

        Try
            ' Finally releases the reader whether or not Read succeeds, before the delete is
            ' issued.
            If dataReader.Read Then
                Dim IsPath As Boolean = BRALEVO.Helpers.Core.ValueOrDefault(dataReader("IsPath"), False)
                If IsPath Then
                    FilePath = dataReader("FilePath").ToString
                End If
            End If
        Finally
            If dataReader IsNot Nothing Then dataReader.Dispose()
        End Try

        ' FileID is an Integer, so the condition is always "FileID = <digits> "; the result is
        ' whatever Core.DDA.Delete returns.
        Return Core.DDA.Delete("FileUploads", ("FileID = " + BRALEVO.Helpers.Core.MakeSQLCompliant(FileID.ToString) + " "), False)
    End Function

    ''' <summary>
    ''' Saves with the upload's own file name and content type and an empty description, through the
    ''' byte-array overload.
    ''' </summary>
    Public Function SaveFile(file As Telerik.Web.UI.UploadedFile, section As String) As Integer
        section = MakeSectionUniform(section)
        ' An upload stream may give fewer bytes a read; StreamToBytes reads them all and closes it.
        Dim arrayBytes() As Byte = BRALEVO.Helpers.Core.StreamToBytes(file.InputStream)

        Dim FileID As Integer = SaveFile(file.FileName, file.ContentType, arrayBytes, "", section)
        Return FileID
    End Function

    Public Function SaveFile(file As Telerik.Web.UI.UploadedFile, section As String, ReferenceTableName As String, ReferenceFieldFileID As String, ReferenceFieldOther As String, ReferenceFieldOtherValue As Object, AdditionalReferenceFieldValues As Dictionary(Of String, Object)) As Integer

        section = MakeSectionUniform(section)
        ' The file row goes in first because its new ID is a value of the link row.
        Dim FileID As Integer = SaveFile(file, section)

        ' With ReferenceFieldFileID "FileID", ReferenceFieldOther "EmployeeID", value 5 and extras
        ' {"IsMain": True}, the link row is FileID=newID, EmployeeID=5, IsMain=True; an extra key
        ' equal to either reference field makes Add throw after the file row was already inserted.
        Dim dict As New Dictionary(Of String, Object)
        dict.Add(ReferenceFieldFileID, FileID)
        dict.Add(ReferenceFieldOther, ReferenceFieldOtherValue)

        If (AdditionalReferenceFieldValues.Count > 0) Then
            For Each kvp As KeyValuePair(Of String, Object) In AdditionalReferenceFieldValues
                dict.Add(kvp.Key, kvp.Value)
            Next
        End If

        Core.DDA.Insert(ReferenceTableName, dict)

        Return FileID
    End Function

    Public Function SaveFile(name As String, contentType As String, data As Byte(), description As String, section As String) As Integer
        section = MakeSectionUniform(section)

        Dim FileID As Integer
        Select Case GetStorageModeBySection(section)
            Case StorageModes.FileSystem
                Return 0
            Case Else
                FileID = SaveToDatabase(name, contentType, data, description, section)
        End Select

        Return FileID
    End Function

    Public Function SaveFile(name As String, contentType As String, path As String, description As String, section As String) As Integer
        section = MakeSectionUniform(section)

        Dim FileID As Integer
        Select Case GetStorageModeBySection(section)
            Case StorageModes.FileSystem
                Return 0
            Case Else
                FileID = SaveToDatabase(name, contentType, path, description, section)
        End Select

        Return FileID
    End Function

    ''' <summary>
    ''' Matching runs on the normalized lower-case form, so "Employee\Photo" also gives Database;
    ''' any other section gives Default.
    ''' </summary>
    Public Function GetStorageModeBySection(section As String) As StorageModes
        section = MakeSectionUniform(section)
        section = section.ToLower()

        Select Case section
            Case "employee/photo"
                Return StorageModes.Database

            Case Else
                Return StorageModes.Default
        End Select
    End Function


    ''' <summary>
    ''' "HR\Employee\Photo" becomes "hr/employee/photo"; each save path calls this so the stored
    ''' Section and the mode lookup agree.
    ''' </summary>
    Private Function MakeSectionUniform(section As String) As String
        section = section.Replace("\", "/").ToLower()
        Return section
    End Function

    Public Function GetFiles(FileIds As String) As IDataReader
        Dim ids As New List(Of String)
        ' Parts that are not integers are dropped, so "3, x,7" gives IN (3,7). Nothing or an empty
        ' input gives IN (NULL), which matches no row.
        For Each part As String In If(FileIds, "").Split(","c)
            Dim id As Integer
            If Integer.TryParse(part.Trim(), id) Then ids.Add(id.ToString())
        Next
        ' Each item is rebuilt from a parsed Integer, so only digits and a minus sign reach the
        ' SQL text.
        Dim query As String = "SELECT * FROM FileUploads WHERE FileID IN (" & String.Join(",", ids.DefaultIfEmpty("NULL")) & ")"
        Return Core.DDA.SelectData(query)
    End Function

    Private Function SaveToDatabase(name As String, contentType As String, data As Byte(), description As String, section As String) As Integer
        section = MakeSectionUniform(section)

        Dim dict As New Dictionary(Of String, Object)
        dict.Add("FileName", name)
        dict.Add("Section", section)
        dict.Add("FileContentType", contentType)
        dict.Add("IsPath", False)
        dict.Add("FileData", data)
        dict.Add("Description", description)
        dict.Add("UploadedDate", Now)
        dict.Add("UploadedByID", Core.UserID)

        Dim FileID As Integer = Core.DDA.Insert("FileUploads", dict)
        Return FileID
    End Function

    ''' <summary>
    ''' A relative path such as "~/docs/a.pdf" is mapped with Server.MapPath, which needs a current
    ''' request; a missing file throws before any insert, and the row stores the bytes rather than
    ''' the path.
    ''' </summary>
    Private Function SaveToDatabase(name As String, contentType As String, OriginalFilePath As String, description As String, section As String) As Integer
        section = MakeSectionUniform(section)

        Dim data As Byte() = New Byte() {}

        If Not IO.Path.IsPathRooted(OriginalFilePath) Then
            OriginalFilePath = System.Web.HttpContext.Current.Server.MapPath(OriginalFilePath)
        End If

        If IO.File.Exists(OriginalFilePath) Then
            data = IO.File.ReadAllBytes(OriginalFilePath)
        Else
            Throw New Exception("File does not exist.")
        End If

        Dim dict As New Dictionary(Of String, Object)
        dict.Add("FileName", name)
        dict.Add("Section", section)
        dict.Add("FileContentType", contentType)
        dict.Add("IsPath", False)
        dict.Add("FileData", data)
        dict.Add("Description", description)
        dict.Add("UploadedDate", Now)
        dict.Add("UploadedByID", Core.UserID)

        Dim FileID As Integer = Core.DDA.Insert("FileUploads", dict)
        Return FileID
    End Function
End Module
End Namespace
