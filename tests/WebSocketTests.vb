Imports eScriptRun

<CollectionDefinition("WebSocket host", DisableParallelization:=True)>
Public Class WebSocketHostCollection
End Class

''' <summary>
''' webSocketsEscriptRun.TestWebSocketHandler, driven as its host drives it (stubs/WebSocketHost):
''' what each connection is sent, and the presence kept by company.
''' </summary>
<Collection("WebSocket host")>
Public Class WebSocketTests

    ''' <summary>Runs the host's commands; gives the lines each connection was sent.</summary>
    Private Function Run(ByVal ParamArray Commands As String()) As List(Of String)
        Dim Output As New StringWriter()
        WebSocketHost.Host.Run(New StringReader(String.Join(vbLf, Commands)), Output)
        Return Output.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    Private Function Company() As String
        Return "ws-" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub Clients_AreSentTheAdminsOfTheirCompanyOnly()
        Dim A = Company(), B = Company()
        Dim Lines = Run($"open adminA c={A}&h=admin-a&l=Alice", $"open clientA c={A}&m=client-a&l=Carl&s=s1",
                        $"open adminB c={B}&h=admin-b&l=Bea", $"open clientB c={B}&m=client-b&l=Dan")
        Assert.Equal(2, Lines.Count)
        Assert.StartsWith("clientA < UsersAdmin{""IP"":"""",""Guid_User"":""admin-a"",""Login"":""Alice""", Lines(0))
        Assert.EndsWith("}]", Lines(0))
        Assert.StartsWith("clientB < UsersAdmin{""IP"":"""",""Guid_User"":""admin-b"",""Login"":""Bea""", Lines(1))
        Assert.DoesNotContain("admin-a", Lines(1))
    End Sub

    <Fact>
    Public Sub Messages_AreRelayedByTheSendersRoleAndEndJobIgnored()
        ' h connections are the agents listed to the admins; an m connection is an admin (isAdmin).
        Dim C = Company()
        Dim Lines = Run($"open agent1 c={C}&h=agent-1&l=Alice", $"open agent2 c={C}&h=agent-2&l=Bea", $"open admin c={C}&m=admin-1&l=Carl",
                        "send admin {""sender"":""admin-1"",""receiver"":""agent-2"",""Type_Message"":""Chat"",""MyCde"":""hello""}",
                        "send agent1 {""isAdmin"":true,""Guid_User"":""agent-1"",""sender"":""agent-1"",""receiver"":""agent-2"",""Type_Message"":""Help""}",
                        "send admin {""sender"":""admin-1"",""receiver"":""agent-2"",""Type_Message"":""X""}",
                        "send agent1 {""sender"":""agent-1"",""Type_Message"":""EndJob""}").Skip(1).ToList()

        ' The admin's message updates its receiver in the agents' list, sent to each agent.
        Assert.Equal({"agent1", "agent2"}, Lines.Take(2).Select(Function(l) l.Split(" "c)(0)))
        Dim Sent = Lines(0).Substring(Lines(0).IndexOf("SendAdminToadmin-1@agent-2@"))
        Assert.Contains("""Guid_User"":""agent-2"",""Login"":""Bea"",""SessionID"":"""",""isAdmin"":false,""Guid_Script"":null,""Page"":null,""Type_Message"":""Chat"",""sender"":""admin-1"",""receiver"":""agent-2""", Sent)
        Assert.Contains("""MyCde"":""hello""", Sent)
        ' An agent's message goes to the admins, whatever admin flag it carries; X from an admin and EndJob go nowhere.
        Assert.StartsWith("admin < SendClientToagent-1@", Lines(2))
        Assert.Equal(3, Lines.Count)
    End Sub

    <Fact>
    Public Sub WaitingUser_IsListedThenForgottenOnClose()
        Dim C = Company()
        Dim Waiting = $"open waiting c={C}&k=user-w&u=Mozilla/5.0 (X11)"
        Assert.Empty(Run(Waiting))
        Assert.Equal("127.0.0.1-Mozilla/", TextHelper.Users_Wait_Accept_Splitter_Lvl2(C)("user-w"))
        Run(Waiting, "close waiting")
        Assert.False(TextHelper.Users_Wait_Accept_Splitter_Lvl2(C).ContainsKey("user-w"))
        ' Without its u parameter a waiting user is neither listed nor taken for an agent.
        Dim D = Company()
        Assert.Empty(Run($"open waiting c={D}&k=user-x"))
        Assert.False(TextHelper.SocketsAdmin.ContainsKey(D))
    End Sub

    <Fact>
    Public Sub AdminClose_UpdatesTheClientsAndTheLastCloseDropsTheCompany()
        Dim C = Company()
        Dim Lines = Run($"open admin c={C}&h=admin-1&l=Alice", $"open client c={C}&m=client-1&l=Carl", "close admin", "close client")
        Assert.Equal("client < UsersAdmin]", Lines.Last())
        Assert.False(TextHelper.SocketsAdmin.ContainsKey(C))
        Assert.False(TextHelper.SocketsClient.ContainsKey(C))
    End Sub
End Class
