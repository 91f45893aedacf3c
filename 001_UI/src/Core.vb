''' <summary>
''' What every BL module shares: the data access on the configured connection and the signed-in user.
''' </summary>
Public Module Core
    ''' <summary>
    ''' A new DirectDataAccess on the default connection that the DirectDataAccess section of web.config names.
    ''' </summary>
    Public ReadOnly Property DDA As BRALEVO.Helpers.Data.DirectDataAccess
        Get
            Return New BRALEVO.Helpers.Data.DirectDataAccess(CType(Nothing, BRALEVO.Helpers.Data.IDataAccessContext))
        End Get
    End Property

    ''' <summary>
    ''' The signed-in user's id, 0 when nobody is signed in.
    ''' </summary>
    Public ReadOnly Property UserID As Integer
        Get
            Dim context = System.Web.HttpContext.Current
            If context Is Nothing OrElse context.User Is Nothing OrElse Not context.User.Identity.IsAuthenticated Then Return 0
            Return CInt(BRALEVO.Helpers.Core.ValueOrDefault(BL.Users.GetUserIDByUsername(context.User.Identity.Name), 0))
        End Get
    End Property
End Module
