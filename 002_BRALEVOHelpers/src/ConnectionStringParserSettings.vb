''' <summary>
''' Holds the key names used to find the server, database, user and password entries in a connection
''' string.
''' </summary>
Public Class ConnectionStringParserSettings
    Public Property DatabaseSourceKey As String
    Public Property DatabaseNameKey As String
    Public Property DatabaseUsernameKey As String
    Public Property DatabasePasswordKey As String

End Class
