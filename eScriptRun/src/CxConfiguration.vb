''' <summary>
''' Description d'une source de données (connexion) telle que le designer et le serveur de configuration la donnent.
''' </summary>
<Serializable()>
Public Class CxConfiguration
    Public Guid_Cx As String = String.Empty
    Public Access_Plugin As String = String.Empty
    Public Catalog As String = String.Empty
    Public Server As String = String.Empty
    Public Cx_User As String = String.Empty
    Public Cx_Pwd As String = String.Empty
    Public Designation As String = String.Empty
    Public Ws_Addr As String = String.Empty
    Public Path_Sentence As String = String.Empty
End Class
