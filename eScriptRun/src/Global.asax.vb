' Stand-in for the sign-in of the wider product's script pages, which are not in this code: they set
' Session("Travail") when a user signs in, and every data_access job checks it. Here each new session
' is signed in.
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Session("Travail") = True
    End Sub

End Class
