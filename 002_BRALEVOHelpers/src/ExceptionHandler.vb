Imports System.Data

Public Class ExceptionHandler
    Public Property ErrorDefinitions As DataTable
    'DataTypes
    'ErrorCode varchar(25)
    'Message 
    'Category class
    'Detail varchar
    'IsCatastrophic bit

    Sub New(ErrorDefinitions As DataTable)
        ' Keeps the caller's table by reference, so later changes to that table show here.
        Me.ErrorDefinitions = ErrorDefinitions
    End Sub

End Class
