Imports System.Web.UI

Partial Class Main
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Runs on every request, postbacks included, so the category list always reflects the current
    ''' table.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadCategories()
    End Sub

    ''' <summary>
    ''' One pass over GetAllCategories fills two outputs in step: a ul of category links in
    ''' div_categories and a select in div_search_categories.
    ''' </summary>
    Private Sub LoadCategories()
        Try
            Using dtr As IDataReader = BL.Categories.GetAllCategories
                ' Each request lists the categories anew; view state brings back the last list on a postback.
                With div_categories
                    .InnerHtml = "<ul>"
                End With
                With div_search_categories
                    .InnerHtml = "<select class='select'>"
                    ' The first option has an empty value so "All Categories" can be told apart
                    ' from any CategoryID.
                    .InnerHtml &= "<option value=''>All Categories</option>"
                End With
                Do While dtr.Read
                    With div_categories
                        .InnerHtml &= "<li>"
                        .InnerHtml &= " <a href='#'>"
                        .InnerHtml &= "<span class='cat-thumb'>"
                        ' Every category gets the same icon and a placeholder href.
                        .InnerHtml &= "<img alt='' src='img/icon/3.png'>"
                        .InnerHtml &= "</span>"
                        .InnerHtml += Server.HtmlEncode(BRALEVO.Helpers.Core.ValueOrDefault(dtr("CategoryName"), ""))
                        .InnerHtml &= "</a>"
                        .InnerHtml &= "</li>"
                    End With
                    With div_search_categories
                        ' The option value is the CategoryID as text; only the name is
                        ' HTML-encoded.
                        .InnerHtml += "<option value='" & dtr("CategoryID").ToString & "'>" + Server.HtmlEncode(BRALEVO.Helpers.Core.ValueOrDefault(dtr("CategoryName"), "")) + "</option>"
                    End With
                Loop
                With div_categories
                    .InnerHtml &= "</ul>"
                End With
                With div_search_categories
                    .InnerHtml &= "</select>"
                End With
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
