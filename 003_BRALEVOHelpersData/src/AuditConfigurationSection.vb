''' <summary>
''' Holds the single audit flag, which stays False unless the Audit handler finds a
''' SetApplicationContextInDatabase attribute that parses as a Boolean.
''' </summary>
Public Class AuditConfigurationSection
#Region " Variables "
    Private _SetApplicationContextInDatabase As Boolean = False
#End Region

#Region " Properties "
    Public Property SetApplicationContextInDatabase() As Boolean
        Get
            Return _SetApplicationContextInDatabase
        End Get
        Set(ByVal value As Boolean)
            _SetApplicationContextInDatabase = value
        End Set
    End Property
#End Region
End Class
