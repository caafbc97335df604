''' <summary>
''' Empty application class that adds no handlers to HttpApplication.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication
End Class
