Option Strict On
Option Explicit On


Partial Public Class Home

    '''<summary>
    '''divProducts_curosel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents divProducts_curosel As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
