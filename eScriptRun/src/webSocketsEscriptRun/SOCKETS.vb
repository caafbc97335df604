Imports Microsoft.Web.WebSockets

Namespace Global.eScript_Dataccess

    ''' <summary>
    ''' Les connexions WebSocket d'une société et les utilisateurs qu'elles portent.
    ''' </summary>
    Public Class SOCKETS
        ''' <summary>
        ''' Guid of the company this entry is filed under in TextHelper.SocketsAdmin or
        ''' TextHelper.SocketsClient.
        ''' </summary>
        Public Key_Guid_Company As String = String.Empty
        ''' <summary>
        ''' Broadcast reaches every handler in this list; the handler adds and removes entries here
        ''' in step with Users.
        ''' </summary>
        Public ListSocket As New WebSocketCollection()
        Public Users As New List(Of USERS_ESCRIPT_RUN)

        ''' <summary>
        ''' No duplicate check here; the handler searches Users by Guid_User before calling this.
        ''' </summary>
        Public Sub Add_User(ByVal User As USERS_ESCRIPT_RUN)
            Users.Add(User)
        End Sub

        ''' <summary>
        ''' The class does not override Equals, so List.Remove drops this exact instance, first
        ''' occurrence only.
        ''' </summary>
        Public Sub Del_User(ByVal User As USERS_ESCRIPT_RUN)
            Users.Remove(User)
        End Sub
    End Class

    ''' <summary>
    ''' Un utilisateur connecté et le dernier message qu'il a échangé.
    ''' </summary>
    Public Class USERS_ESCRIPT_RUN
        Public IP As String = String.Empty
        Public Guid_User As String = String.Empty
        Public Login As String = String.Empty
        Public SessionID As String = String.Empty
        Public isAdmin As Boolean = False
        Public Guid_Script As String = String.Empty
        Public Page As String = String.Empty
        ''' <summary>
        ''' Type_Message, sender, receiver, invokedId and MyCde hold the last message's fields,
        ''' overwritten by the handler's OnMessage.
        ''' </summary>
        Public Type_Message As String = String.Empty
        Public sender As String = String.Empty
        Public receiver As String = String.Empty
        Public invokedId As String = String.Empty
        Public MyCde As String = String.Empty

        ''' <summary>
        ''' JavaScriptSerializer.Deserialize needs this parameterless constructor to rebuild a
        ''' record from an incoming message.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal Me_IP As String, ByVal Me_Guid_User As String, ByVal Me_Login As String)
            IP = Me_IP
            Guid_User = Me_Guid_User
            Login = Me_Login
        End Sub
    End Class

End Namespace
