Partial Class ArticleWeb
    Inherits System.Web.UI.Page
End Class
