Imports System

Public Interface IDataAccessContext

    Property UserIdentifier() As String

End Interface

<Serializable()> Public Class SQLQuery
    ''' <summary>
    ''' SQL Query which is executed before the main SQL
    ''' </summary>
    Public PreSQL As New List(Of String)
    ''' <summary>
    ''' SQL Query which is executed after the main SQL
    ''' </summary>
    Public PostSQL As New List(Of String)

    ''' <summary>
    ''' ADO.NET SQL Query string using SQL parameter place holders
    ''' </summary>
    ''' <remarks>Use the name without the @ place holder character in the query.
    ''' For example: @text is referenced as "text" in the query. And also
    ''' only in the parameters dictionary. But <b>not</b> here.</remarks>
    Public Property SQL As String
    Public Property Parameters As Dictionary(Of String, Object)
    ''' <summary>
    ''' Names of columns to sort output by as a comma seperated string. For example "Name, DateCreated"
    ''' </summary>
    ''' <remarks>For columns starting with a number, add brackets around the column name.
    ''' For example: [123abc] instead of 123abc.</remarks>
    Public Property SortBy As String

End Class
