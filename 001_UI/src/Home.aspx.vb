Imports System.Web.UI
Partial Class Home
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Load only on the first request: InnerHtml keeps its markup in view state across postbacks,
    ''' and LoadProducts appends with &amp;=, so calling it again would duplicate the list.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadProducts()
        End If
    End Sub

    ''' <summary>
    ''' Builds the product grid as raw HTML in divProducts_curosel from one pass over
    ''' GetAllProducts: a single col-md-3 wrapper holds one single-product block per row.
    ''' </summary>
    Private Sub LoadProducts()
        Try
            Using dtr As IDataReader = BL.Products.GetAllProducts
                With divProducts_curosel
                    .InnerHtml &= "<div class=' col-md-3'>"
                    Do While dtr.Read
                        .InnerHtml &= "<div class='single-product'>"
                        .InnerHtml &= " <div class='product-img'>"
                        .InnerHtml &= "  <a href='#'>"
                        ' FileIds goes to Files.GetFiles as is, with null turned into ""; only the
                        ' first returned file becomes the image, and no file leaves the link
                        ' empty.
                        Using dtr2 = BL.Files.GetFiles(CStr(BRALEVO.Helpers.Core.ValueOrDefault(dtr("FileIds"), "")))
                            If dtr2.Read Then
                                .InnerHtml &= "   <img class='primary-image' src='" & Server.HtmlEncode(BRALEVO.Helpers.Core.ValueOrDefault(dtr2("FilePath"), "").ToString) & "' alt=''/>"
                            End If
                        End Using
                        .InnerHtml &= "  </a>"
                        .InnerHtml &= " </div>"
                        .InnerHtml &= " <div class='product-content'>"
                        .InnerHtml &= "  <div class='price-box'>"
                        ' The price is HTML-encoded and prefixed with a dollar sign; a null price
                        ' shows just "$".
                        .InnerHtml &= "   <span class='special-price'>$" & Server.HtmlEncode(BRALEVO.Helpers.Core.ValueOrDefault(dtr("Price"), "").ToString) & "</span>"
                        .InnerHtml &= "  </div>"
                        .InnerHtml += "  <h2 class='product-name'><a href='#'>" + Server.HtmlEncode(BRALEVO.Helpers.Core.ValueOrDefault(dtr("ProductName"), "")) + "</a></h2>"
                        .InnerHtml &= "  <div class='pro-rating'>"
                        .InnerHtml &= "   <div class='pro_one'>"
                        ' The rating is fixed markup, four empty stars here and one in pro_two,
                        ' not taken from any product data.
                        .InnerHtml &= "    <a href='#'><i class='fa fa-star-o'></i></a>"
                        .InnerHtml &= "    <a href='#'><i class='fa fa-star-o'></i></a>"
                        .InnerHtml &= "    <a href='#'><i class='fa fa-star-o'></i></a>"
                        .InnerHtml &= "    <a href='#'><i class='fa fa-star-o'></i></a>"
                        .InnerHtml &= "   </div>"
                        .InnerHtml &= "   <div class='pro_two'>"
                        .InnerHtml &= "    <a href='#'><i class='fa fa-star-o'></i></a>"
                        .InnerHtml &= "   </div>"
                        .InnerHtml &= "  </div>"
                        .InnerHtml &= " </div>"
                        .InnerHtml &= "</div>"
                    Loop
                    .InnerHtml &= "</div>"
                End With
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the reader from Files.GetFiles undisposed, typed as Object since no return type is
    ''' declared; the caller must dispose it.
    ''' </summary>
    Function LoadPictures(Ids As String)
        Return UI.BL.Files.GetFiles(Ids)
    End Function

End Class
