Imports System.Web
Imports Microsoft.Web.WebSockets
Imports System.Collections.Concurrent
Imports eScript_Dataccess
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.Linq

Namespace webSocketsEscriptRun
''' <summary>
''' Each instance serves one WebSocket connection. OnOpen files the connection by company in the
''' shared TextHelper dictionaries according to its query string. OnMessage updates stored user
''' records and broadcasts them. OnClose undoes what OnOpen registered. Query keys: c is the
''' company, and one of m, h or k chooses the role.
''' </summary>
Public Class TestWebSocketHandler
    Inherits WebSocketHandler

    Private Shared ReadOnly WebSockets As New WebSocketCollection()
    ''' <summary>
    ''' Per-connection state that OnOpen sets and OnMessage and OnClose read; Guid_Company stays
    ''' Nothing when OnOpen registers nothing, which makes OnClose return at once.
    ''' </summary>
    Private Guid_Company As String
    Private GuidUser As String
    ''' <summary>
    ''' True only for connections opened with k; OnClose then removes Key from the waiting table
    ''' instead of touching the socket lists.
    ''' </summary>
    Private isWaitingAccept As Boolean
    Private Key As String


    'es appelée quand un client se connecte via web socket
    Public Overrides Sub OnOpen()
        Dim WasClient As Boolean = False
        Dim WasAdmin As Boolean = False
        Dim CurrentSocket As SOCKETS = New SOCKETS
        Dim NewSocket As SOCKETS
        Dim NewUser As New USERS_ESCRIPT_RUN
        Dim CurrentUser As USERS_ESCRIPT_RUN = Nothing

        ' Without c nothing is registered, and every field keeps its default.
        If String.IsNullOrEmpty(Me.WebSocketContext.QueryString.Get("c")) = False Then
            ' The order of these tests means m wins over h, and h over k, when several are given.
            If String.IsNullOrEmpty(Me.WebSocketContext.QueryString.Get("m")) = False Then
                GuidUser = Me.WebSocketContext.QueryString.Get("m")
                WasAdmin = True
                isWaitingAccept = False
            ElseIf String.IsNullOrEmpty(Me.WebSocketContext.QueryString.Get("h")) = False Then
                GuidUser = Me.WebSocketContext.QueryString.Get("h")
                isWaitingAccept = False
            ElseIf String.IsNullOrEmpty(Me.WebSocketContext.QueryString.Get("k")) = False Then
                Try
                    Guid_Company = Me.WebSocketContext.QueryString.Get("c")
                    Dim guid_user As String = Me.WebSocketContext.QueryString.Get("k")
                    Dim IP As String = String.Empty
                    Dim _httpContext = HttpContext.Current
                    ' With a forwarding header, the first comma-separated entry is used, so "a,b"
                    ' gives "a"; without one, the direct client address is used.
                    Dim forwardedFor = _httpContext.Request.ServerVariables("HTTP_X_FORWARDED_FOR")
                    If String.IsNullOrEmpty(forwardedFor) Then
                        IP = _httpContext.Request.ServerVariables("REMOTE_ADDR")
                    Else
                        Dim addresses = forwardedFor.Split(","c)

                        IP = addresses(0)
                    End If
                    If TextHelper.Users_Wait_Accept_Splitter_Lvl2.ContainsKey(Me.WebSocketContext.QueryString.Get("c")) = False Then
                        'cas de la 1ère connexion, aucun users n'est connecté
                        Dim Hashtable As New Hashtable

                        ' The stored value is the IP, a dash and the first 8 characters of u: u
                        ' "abcdefgh123" gives IP-abcdefgh. A missing or shorter u throws, and the
                        ' Catch below leaves without registering.
                        Hashtable.Add(guid_user, IP & "-" + Me.WebSocketContext.QueryString.Get("u").Substring(0, 8))
                        TextHelper.Users_Wait_Accept_Splitter_Lvl2.TryAdd(Me.WebSocketContext.QueryString.Get("c"), Hashtable)
                    Else
                        Dim h As Hashtable = TextHelper.Users_Wait_Accept_Splitter_Lvl2(Me.WebSocketContext.QueryString.Get("c"))

                        ' A guid already waiting keeps its first value; a second k connection for
                        ' it adds nothing.
                        If h.Contains(guid_user) = False Then
                            h.Add(guid_user, IP & "-" + Me.WebSocketContext.QueryString.Get("u").Substring(0, 8))
                        End If
                    End If

                    ' Key lets OnClose find this entry again; Exit Sub keeps the connection out of
                    ' the socket lists.
                    isWaitingAccept = True
                    Key = guid_user
                    Exit Sub
                Catch
                    Exit Sub
                End Try
            Else
                ' When m, h and k are all missing, Guid_Company stays Nothing, so OnClose has
                ' nothing to undo.
                Exit Sub
            End If

            Try
                Guid_Company = Me.WebSocketContext.QueryString.Get("c")
                ' h connections, where WasAdmin is False, are filed in TextHelper.SocketsAdmin,
                ' and m connections in TextHelper.SocketsClient; OnMessage and OnClose rely on
                ' this split.
                If WasAdmin = False Then
                    log4net.LogManager.GetLogger("socketslogger").Debug("Connexion d'un user Admin : " & Me.WebSocketContext.QueryString.Get("h"))

                    If TextHelper.SocketsAdmin.ContainsKey(Guid_Company) = True Then
                        WasClient = True
                        CurrentSocket = TextHelper.SocketsAdmin(Guid_Company)
                    End If

                    ' If several records share GuidUser, the last one found is kept.
                    If WasClient = True Then
                        For Each u As USERS_ESCRIPT_RUN In CurrentSocket.Users
                            If u.Guid_User = GuidUser Then
                                CurrentUser = u
                            End If
                        Next

                        ' On a user's first connection, the socket and a new record go in
                        ' together, so ListSocket and Users grow in step. The record's IP is empty
                        ' and its isAdmin is False on this path.
                        If CurrentUser Is Nothing Then
                            CurrentSocket.ListSocket.Add(Me)


                            Dim user As New USERS_ESCRIPT_RUN(String.Empty, GuidUser, Me.WebSocketContext.QueryString.Get("l"))


                            user.SessionID = Me.WebSocketContext.QueryString.Get("s")
                            user.isAdmin = WasAdmin
                            user.Guid_Script = Me.WebSocketContext.QueryString.Get("p")
                            user.Page = Me.WebSocketContext.QueryString.Get("q")


                            CurrentSocket.Add_User(user)
                        Else
                            ' For a known user, the socket opened with the same h value is swapped
                            ' for this one and the stored record is kept. Leaving at once after
                            ' the change stops the loop from going on over the altered collection.
                            ' If no socket matches, this one is not added.
                            For Each _user In CurrentSocket.ListSocket
                                If _user.WebSocketContext.QueryString.Get("h") = Me.WebSocketContext.QueryString.Get("h") Then
                                    CurrentSocket.ListSocket.Remove(_user)
                                    CurrentSocket.ListSocket.Add(Me)
                                    Exit Sub
                                End If
                            Next

                        End If

                    Else
                        ' No SOCKETS exists yet for the company, so one is built holding this
                        ' socket and user, then published in the dictionary.
                        NewSocket = New SOCKETS
                        NewSocket.ListSocket.Add(Me)
                        NewSocket.Key_Guid_Company = Me.WebSocketContext.QueryString.Get("c")

                        CurrentSocket = NewSocket
                        Dim user As New USERS_ESCRIPT_RUN(String.Empty, GuidUser, Me.WebSocketContext.QueryString.Get("l"))

                        ' WasAdmin is False throughout this branch, so Guid_Script and Page are
                        ' always set here; SessionID stays empty on this path.
                        If WasAdmin = False Then
                            user.Guid_Script = Me.WebSocketContext.QueryString.Get("p")
                            user.Page = Me.WebSocketContext.QueryString.Get("q")
                        End If


                        CurrentSocket.Add_User(user)

                        TextHelper.SocketsAdmin.TryAdd(Guid_Company, NewSocket)
                    End If
                Else

                    log4net.LogManager.GetLogger("socketslogger").Debug("Connexion d'un user : " & Me.WebSocketContext.QueryString.Get("m"))


                    ' Same steps as the h branch, but in TextHelper.SocketsClient, and the record
                    ' keeps no script or page.
                    If TextHelper.SocketsClient.ContainsKey(Guid_Company) = True Then
                        WasClient = True
                        CurrentSocket = TextHelper.SocketsClient(Guid_Company)
                    End If


                    If WasClient = True Then


                        For Each u As USERS_ESCRIPT_RUN In CurrentSocket.Users
                            If u.Guid_User = GuidUser Then
                                CurrentUser = u
                            End If
                        Next


                        If CurrentUser Is Nothing Then


                            CurrentSocket.ListSocket.Add(Me)

                            Dim user As New USERS_ESCRIPT_RUN(String.Empty, GuidUser, Me.WebSocketContext.QueryString.Get("l"))
                            user.SessionID = Me.WebSocketContext.QueryString.Get("s")
                            user.isAdmin = WasAdmin

                            CurrentSocket.Add_User(user)
                        Else

                            ' Matching is on the m value here, and the Exit Sub skips the
                            ' admin-list broadcast below.
                            For Each _user In CurrentSocket.ListSocket
                                If _user.WebSocketContext.QueryString.Get("m") = Me.WebSocketContext.QueryString.Get("m") Then
                                    CurrentSocket.ListSocket.Remove(_user)
                                    CurrentSocket.ListSocket.Add(Me)
                                    Exit Sub
                                End If
                            Next

                        End If

                    Else

                        NewSocket = New SOCKETS
                        NewSocket.ListSocket.Add(Me)
                        NewSocket.Key_Guid_Company = Me.WebSocketContext.QueryString.Get("c")
                        CurrentSocket = NewSocket

                        Dim user As New USERS_ESCRIPT_RUN(String.Empty, GuidUser, Me.WebSocketContext.QueryString.Get("l"))
                        user.isAdmin = WasAdmin

                        CurrentSocket.Add_User(user)
                        TextHelper.SocketsClient.TryAdd(Guid_Company, NewSocket)
                    End If

                    ' Once a client has joined, every client socket of the company receives the
                    ' admin user list. Substring(1) drops the array's opening bracket, so [{...}]
                    ' is sent as UsersAdmin{...}], and an empty list as UsersAdmin].
                    If TextHelper.SocketsAdmin.ContainsKey(Guid_Company) = True Then
                        Dim Users_Admin As SOCKETS = TextHelper.SocketsAdmin(Guid_Company)
                        Dim JSON As String
                        Dim serializer As New JavaScriptSerializer
                        JSON = serializer.Serialize(Users_Admin.Users)
                        CurrentSocket.ListSocket.Broadcast("UsersAdmin" & JSON.Substring(1))
                    End If
                End If
            Catch

            End Try

        End If

    End Sub

    'contrôle acces
    'message chat 
    'message aux personnes du meme groupe de manière général

    Public Overrides Sub OnMessage(ByVal UserJson As String)

        Dim serializer As New JavaScriptSerializer
        Dim user As USERS_ESCRIPT_RUN
        ' Deserialization runs before the Try, so an exception from malformed JSON is not caught
        ' inside OnMessage.
        user = serializer.Deserialize(Of USERS_ESCRIPT_RUN)(UserJson)
        ' Whatever isAdmin the client sends is discarded, so the branch taken below follows how
        ' the connection was opened.
        user.isAdmin = Not String.IsNullOrEmpty(Me.WebSocketContext.QueryString.Get("m"))

        Try

            ' EndJob from any connection, and X from an m connection, are accepted with no effect.
            If user.Type_Message = "EndJob" Or (user.Type_Message = "X" And user.isAdmin = True) Then


            Else
                ' For an m connection, the message fields are copied into each admin-list record
                ' whose Guid_User equals receiver, and the whole admin list is then sent to every
                ' admin socket.
                If user.isAdmin = True Then

                    If TextHelper.SocketsAdmin.ContainsKey(Guid_Company) = True Then

                        ' The frame is SendAdminTo, then sender, @, receiver, @ and the list
                        ' without its leading bracket; a null sender or receiver throws on
                        ' ToString, and the Catch drops the message.
                        Dim _sockets As SOCKETS = TextHelper.SocketsAdmin(Guid_Company)

                        'mise à jour du user dans le sockets
                        For Each _user As USERS_ESCRIPT_RUN In _sockets.Users
                            'envoi uniquement au destinataire

                            If _user.Guid_User = user.receiver Then
                                _user.invokedId = user.invokedId
                                _user.IP = user.IP
                                _user.SessionID = user.SessionID
                                ' Guid_Script and Page are not copied on this path, unlike the
                                ' other branch.
                                _user.Type_Message = user.Type_Message
                                _user.sender = user.sender
                                _user.receiver = user.receiver
                                _user.MyCde = user.MyCde

                            End If
                        Next

                        'serialisation json
                        _sockets.ListSocket.Broadcast("SendAdminTo" & user.sender.ToString & "@" & user.receiver.ToString & "@" & serializer.Serialize(_sockets.Users).Substring(1))
                    End If
                Else

                    ' Any other connection updates its own record in the admin list, matched on
                    ' Guid_User, and sends it to every client socket; with no admin entry for the
                    ' company, nothing happens.
                    If TextHelper.SocketsAdmin.ContainsKey(Guid_Company) = True Then
                        ' If no Guid_User matches, this stays an empty record, and that empty
                        ' record is what gets sent.
                        Dim _user As New USERS_ESCRIPT_RUN
                        Dim _sockets As SOCKETS = TextHelper.SocketsAdmin(Guid_Company)


                        'mise à jour du user dans le sockets

                        For Each _u As USERS_ESCRIPT_RUN In _sockets.Users

                            If _u.Guid_User = user.Guid_User Then
                                _u.invokedId = user.invokedId
                                _u.IP = user.IP
                                _u.Guid_Script = user.Guid_Script
                                _u.Page = user.Page
                                _u.Type_Message = user.Type_Message
                                _u.sender = user.sender
                                _u.receiver = user.receiver
                                _u.MyCde = user.MyCde
                                _user = _u
                            End If
                        Next

                        'serialisation json
                        If TextHelper.SocketsClient.ContainsKey(Guid_Company) = True Then
                            ' The frame is SendClientTo, sender, @ and the serialized record with
                            ' its opening brace removed, so {"IP":...} is sent as "IP":...}.
                            Dim _socketsSend As SOCKETS = TextHelper.SocketsClient(Guid_Company)
                            _socketsSend.ListSocket.Broadcast("SendClientTo" & user.sender.ToString & "@" & serializer.Serialize(_user).Substring(1))
                        End If

                    Else
                        'pas de splitter admin
                    End If

                End If




            End If


        Catch e As Exception
        End Try

    End Sub


    'lorsqu'on ferme la socket
    Public Overrides Sub OnClose()



        Dim CurrentSocket As SOCKETS
        Dim UserDeleted As Boolean = False
        ' Connections that never set Guid_Company have nothing to undo.
        If Guid_Company Is Nothing Then Exit Sub


        ' A waiting connection only has its Key removed from the waiting table; the company's
        ' table itself stays, even when empty.
        If isWaitingAccept = True Then
            If TextHelper.Users_Wait_Accept_Splitter_Lvl2.ContainsKey(Guid_Company) = True Then
                Dim h As Hashtable = TextHelper.Users_Wait_Accept_Splitter_Lvl2(Guid_Company)

                If h.Contains(Key) = True Then
                    h.Remove(Key)
                End If
            End If
        Else
            ' Other connections are looked up among admins first, then among clients. Only the
            ' first record with GuidUser is removed, and Exit For stops the loop from going on
            ' over the changed list.
            If TextHelper.SocketsAdmin.ContainsKey(Guid_Company) = True Then
                CurrentSocket = TextHelper.SocketsAdmin(Guid_Company)

                For Each u As USERS_ESCRIPT_RUN In CurrentSocket.Users
                    If u.Guid_User = GuidUser Then
                        CurrentSocket.Del_User(u)
                        UserDeleted = True
                        Exit For
                    End If
                Next

                If UserDeleted = True Then
                    log4net.LogManager.GetLogger("socketslogger").Debug("Déconnexion d'un user Admin : " & GuidUser)
                    CurrentSocket.ListSocket.Remove(Me)

                    ' The company entry goes when its last user leaves, so the next h connection
                    ' builds a fresh SOCKETS.
                    If CurrentSocket.Users.Count() = 0 Then
                        TextHelper.SocketsAdmin.TryRemove(Guid_Company, CurrentSocket)
                    End If

                    ' Clients are sent the remaining admin list in the same UsersAdmin frame that
                    ' OnOpen sends.
                    If TextHelper.SocketsClient.ContainsKey(Guid_Company) = True Then
                        Dim Sockets_Client As SOCKETS = TextHelper.SocketsClient(Guid_Company)
                        Dim JSON As String
                        Dim serializer As New JavaScriptSerializer
                        JSON = serializer.Serialize(CurrentSocket.Users)
                        Sockets_Client.ListSocket.Broadcast("UsersAdmin" & JSON.Substring(1))
                    End If
                    ' Leaving here means a user found among admins is never also searched among
                    ' clients.
                    Exit Sub
                End If
            End If

            'un client est deconnecté, il faut le retirer des users de Sockets
            If TextHelper.SocketsClient.ContainsKey(Guid_Company) = True Then
                CurrentSocket = TextHelper.SocketsClient(Guid_Company)

                For Each u As USERS_ESCRIPT_RUN In CurrentSocket.Users
                    If u Is Nothing = False Then
                        If u.Guid_User = GuidUser Then
                            CurrentSocket.Del_User(u)
                            UserDeleted = True
                            Exit For
                        End If
                    End If

                Next

                ' A client found here is removed along with its socket; unlike the admin case, no
                ' one is notified.
                If UserDeleted = True Then
                    log4net.LogManager.GetLogger("socketslogger").Debug("Déconnexion d'un user Client : " & GuidUser)
                    CurrentSocket.ListSocket.Remove(Me)

                    If CurrentSocket.Users.Count() = 0 Then
                        TextHelper.SocketsClient.TryRemove(Guid_Company, CurrentSocket)
                    End If

                End If
            End If


        End If


    End Sub

    ''' <summary>
    ''' Retourne la date et l'heure du jour au format AAAAMMJJHHMMSS
    ''' </summary>
    Private Function DateTimeToYYYYMMDDHHMMSS() As String
        ' Each part is padded by prefixing "0" and keeping the last two characters: month 3 gives
        ' "03", and 11 gives "11" from "011". Each part reads Now separately.
        Return Now.Year.ToString & Right("0" & Now.Month.ToString, 2) & Right("0" & Now.Day.ToString, 2) & Right("0" & Now.Hour.ToString, 2) & Right("0" & Now.Minute.ToString, 2) & Right("0" & Now.Second.ToString, 2)
    End Function

End Class
End Namespace
