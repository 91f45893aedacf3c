Namespace BL
''' <summary>
''' Data access for user accounts: each function builds SQL over Users (or Roles/Accounts) and
''' passes it to Core.DDA; readers returned by GetAllUsers, GetUsers and GetUserByUserID stay open
''' and the caller must dispose them.
''' </summary>
Public Module Users

    ''' <summary>
    ''' Column names come from the dictionary keys; the Integer result is whatever Core.DDA.Insert
    ''' returns.
    ''' </summary>
    Public Function InsertUser(dict As Dictionary(Of String, Object)) As Integer
        Return Core.DDA.Insert("Users", dict)
    End Function

    Public Function UpdateUser(dict As Dictionary(Of String, Object), UserID As Integer) As Integer
        Return Core.DDA.Update("Users", dict, "UserID=" & UserID)
    End Function

    Public Function DeleteUser(UserID As Integer) As Integer
        Return Core.DDA.Delete("Users", "UserID=" & UserID, False)
    End Function

    Public Function GetAllUsers() As IDataReader
        Dim sqlstr As String = "SELECT * FROM Users"
        Return Core.DDA.SelectData(sqlstr)
    End Function

#Region "Kendo UI"
    Public Function GetUsers(ByVal searchFor As String, criteria As String, startRowIndex As Integer, ByVal maximumRows As Integer, SortBy As String) As IDataReader
        Dim sqlstr As String = "SELECT * FROM Users "

        ' An empty SortBy falls back to ascending order on the User column.
        If SortBy = "" Then
            SortBy = " User ASC"
        End If

        ' Core.DDA.SelectDataPaginated applies the row window and the ordering to the unfiltered
        ' base query.
        Return Core.DDA.SelectDataPaginated(sqlstr, startRowIndex, maximumRows, SortBy)

    End Function

    Public Function GetUsersCount(ByVal searchFor As String, criteria As String) As Integer
        Dim sqlstr As String = "SELECT * FROM Users "

        ' Counts the same base query that GetUsers pages over, so the total matches the paged
        ' list.
        Return Core.DDA.SelectDataCount(sqlstr)
    End Function

#End Region

    Public Function DoesUsernameExists(Username As String) As Boolean
        Dim sqlstr As String = "SELECT * FROM Users WHERE Username = @Username "
        Dim result As Boolean = False
        Dim dict As New Dictionary(Of String, Object)
        dict.Add("Username", Username)

        ' Any matching row makes the result True, so a name held by several rows still gives True;
        ' the reader is closed before returning.
        Using dtr As IDataReader = Core.DDA.SelectData(sqlstr, dict)
            If dtr.Read Then
                result = True
            End If
            dtr.Close()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' UserID is taken as a String and bound as a parameter; RoleOfUserByUserID converts its
    ''' Integer with CStr to call this.
    ''' </summary>
    Public Function GetUserByUserID(UserID As String) As IDataReader
        Dim sqlstr As String = "SELECT * FROM Users WHERE UserID = @UserID"
        Dim dict As New Dictionary(Of String, Object)
        dict.Add("UserID", UserID)

        ' The reader is returned open; the caller owns it and must dispose it, as
        ' RoleOfUserByUserID does.
        Return Core.DDA.SelectData(sqlstr, dict)
    End Function

    Public Function AuthenticateUser(username As String, password As String) As Boolean

        Dim SQL As String = "SELECT * FROM Users WHERE Username = @username and Password = @password"
        Dim result As Boolean = False
        Dim dict As New Dictionary(Of String, Object)

        dict.Add("username", username)
        dict.Add("password", password)

        ' SelectDataCount returns the number of matching rows; any count above zero authenticates,
        ' so duplicate rows also pass.
        Dim COUNT As Integer = Core.DDA.SelectDataCount(SQL, dict)

        If COUNT > 0 Then
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the Role column stored on the Users row itself, unlike GetRoleByUserID, which takes
    ''' Role from the joined Roles table; a missing user or a null Role gives "".
    ''' </summary>
    Public Function RoleOfUserByUserID(UserID As Integer) As String
        Dim result As String = ""
        Using DTR As IDataReader = GetUserByUserID(CStr(UserID))
            If DTR.Read Then
                result = BRALEVO.Helpers.Core.ValueOrDefault(DTR("Role"), "").ToString
            End If
            DTR.Close()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Looks up the Accounts table by its Email column, not Users; only the first matching row's
    ''' Role is used, and no match gives "".
    ''' </summary>
    Public Function GetRolesByUsername(username As String) As String
        Dim SQL As String = "SELECT * FROM Accounts WHERE Email = @Username "
        Dim dict As New Dictionary(Of String, Object)
        dict.Add("Username", username)

        Dim result As String = ""

        Using DTR As IDataReader = Core.DDA.SelectData(SQL, dict)
            If DTR.Read Then
                result = BRALEVO.Helpers.Core.ValueOrDefault(DTR("Role"), "").ToString
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' The result is held as an Integer and converted on return, so an unknown username yields the
    ''' text "0".
    ''' </summary>
    Public Function GetUserIDByUsername(username As String) As String
        Dim SQL As String = "SELECT * FROM Users WHERE Username = @Username "
        Dim dict As New Dictionary(Of String, Object)
        dict.Add("Username", username)

        Dim result As Integer = 0

        Using DTR As IDataReader = Core.DDA.SelectData(SQL, dict)
            If DTR.Read Then
                result = BRALEVO.Helpers.Core.ValueOrDefault(DTR("UserID"), 0)
            End If
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Joins on Users.RoleID = Roles.UserTypeID and returns that UserTypeID; 0 when no user has the
    ''' name or its RoleID has no Roles row.
    ''' </summary>
    Public Function GetRoleIDByUsername(username As String) As Integer
        Dim SQL As String = "SELECT Roles.* FROM Roles INNER JOIN Users ON Users.RoleID = Roles.UserTypeID  WHERE Users.Username = @Username"
        Dim result As Integer = 0
        Dim dict As New Dictionary(Of String, Object)
        dict.Add("Username", username)

        Using DTR As IDataReader = Core.DDA.SelectData(SQL, dict)
            If DTR.Read Then
                result = BRALEVO.Helpers.Core.ValueOrDefault(DTR("UserTypeID"), 0)
            End If
            DTR.Close()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' isfull False returns the first name alone; isfull True joins last then first name through
    ''' ConcatCSV with ", ", or first then last with " " when FL is also True.
    ''' </summary>
    Public Function GetUserNameByUserID(userid As Integer, Optional isfull As Boolean = False, Optional FL As Boolean = False) As String
        Dim sqlStr As String = "SELECT * FROM Users WHERE UserID = " & userid
        Dim result As String = ""
        Using dtr As IDataReader = Core.DDA.SelectData(sqlStr)
            If dtr.Read Then
                If Not isfull Then
                    result = BRALEVO.Helpers.Core.ValueOrDefault(dtr("FirstName"), "").ToString
                Else
                    If Not FL Then
                        result = BRALEVO.Helpers.Core.ConcatCSV(BRALEVO.Helpers.Core.ValueOrDefault(dtr("LastName"), "").ToString, CStr(BRALEVO.Helpers.Core.ValueOrDefault(dtr("FirstName"), "")), ", ")
                    Else
                        result = BRALEVO.Helpers.Core.ConcatCSV(BRALEVO.Helpers.Core.ValueOrDefault(dtr("FirstName"), "").ToString, CStr(BRALEVO.Helpers.Core.ValueOrDefault(dtr("LastName"), "")), " ")
                    End If
                End If
            End If
            dtr.Close()
        End Using

        Return result
    End Function

    Public Function GetRoleByUserID(UserID As Integer) As String
        ' The WHERE on Users.UserID drops rows with no matching user, so the LEFT JOIN acts like
        ' an inner join here; no row gives "".
        Dim SQL As String = "SELECT ROLES.* FROM Roles LEFT JOIN Users ON Users.RoleID = Roles.UserTypeID WHERE Users.UserID = " & UserID
        Dim Result As String = ""
        Using DTR As IDataReader = Core.DDA.SelectData(SQL)
            If DTR.Read Then
                Result = BRALEVO.Helpers.Core.ValueOrDefault(DTR("Role"), "").ToString
            End If
            DTR.Close()
        End Using
        Return Result
    End Function

End Module
End Namespace
