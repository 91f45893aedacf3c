Imports BRALEVO.Helpers

Public Module WebMsgBox

    ''' <summary>
    ''' The current request handler when it is a Page, otherwise Nothing, which makes every Show
    ''' method do nothing.
    ''' </summary>
    Public ReadOnly Property Page As System.Web.UI.Page
        Get
            If TypeOf System.Web.HttpContext.Current.Handler Is System.Web.UI.Page Then
                Return CType(System.Web.HttpContext.Current.Handler, System.Web.UI.Page)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Each overload registers a startup alert under its own fixed key; ScriptManager ignores a
    ''' second script with the same type and key in one request, so only the first message per key
    ''' is shown.
    ''' </summary>
    Public Sub ShowError(ex As Exception, Optional showIntrusive As Boolean = True)
        If Page IsNot Nothing Then
            If showIntrusive Then
                ' FixJSString prepares the message for the single-quoted alert literal it is
                ' placed in.
                System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Error1", "alert('" & BRALEVO.Helpers.Core.FixJSString(ex.Message) & "');", True)
            End If
        End If
    End Sub

    Public Sub ShowError(msg As String, Optional showIntrusive As Boolean = True)
        If Page IsNot Nothing Then
            If showIntrusive Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Error2", "alert('" & BRALEVO.Helpers.Core.FixJSString(msg) & "');", True)
            End If
        End If
    End Sub

    Public Sub ShowError(msg As String, ex As Exception, Optional showIntrusive As Boolean = True)
        If Page IsNot Nothing Then
            If showIntrusive Then
                ' ConcatCSV joins msg and ". \n\n" with ", ", then the full ex.ToString, with
                ' type, message and stack trace, follows after "Error Details: ".
                Dim s = BRALEVO.Helpers.Core.ConcatCSV(msg, ". \n\n", ", ") & "Error Details: " & ex.ToString
                System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Error3", "alert('" & BRALEVO.Helpers.Core.FixJSString(s) & ".');", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ShowWarning and ShowInfo alert whenever a Page exists.
    ''' </summary>
    Public Sub ShowWarning(msg As String, Optional showIntrusive As Boolean = False)
        If Page IsNot Nothing Then
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Warning", "alert('" & BRALEVO.Helpers.Core.FixJSString(msg) & "');", True)
        End If
    End Sub

    Public Sub ShowInfo(msg As String, Optional showIntrusive As Boolean = False)
        If Page IsNot Nothing Then
            System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Info", "alert('" & BRALEVO.Helpers.Core.FixJSString(msg) & "');", True)
        End If
    End Sub

    ''' <summary>
    ''' Shows nothing unless mustShow is True.
    ''' </summary>
    Public Sub ShowSuccess(msg As String, Optional mustShow As Boolean = False, Optional showIntrusive As Boolean = False)
        If Page IsNot Nothing Then
            If mustShow Then
                System.Web.UI.ScriptManager.RegisterStartupScript(Page, GetType(System.Web.UI.Page), "WebMsgBox_Success", "alert('" & BRALEVO.Helpers.Core.FixJSString(msg) & "');", True)
            End If
        End If
    End Sub

End Module
