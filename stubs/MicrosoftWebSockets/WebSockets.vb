' Stand-in for the Microsoft.WebSockets library (namespace Microsoft.Web.WebSockets), which NuGet does
' not serve here, written from the calls of eScriptRun's webSocketsEscriptRun handlers. Under IIS,
' AcceptWebSocketRequest hands the socket to the handler through System.Web's own
' AcceptWebSocketRequest; a host that has none (stubs/WebSocketHost) opens the handler itself.
Imports System.IO
Imports System.Net.WebSockets
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports System.Web.WebSockets

''' <summary>What a handler knows of the request that opened its connection.</summary>
Public Class WebSocketRequestContext
    Public ReadOnly Property QueryString As NameValueCollection

    Public Sub New(ByVal Me_QueryString As NameValueCollection)
        QueryString = Me_QueryString
    End Sub
End Class

''' <summary>One WebSocket connection: the host calls OnOpen, OnMessage for each text, then OnClose.</summary>
Public Class WebSocketHandler
    Private SendText As Action(Of String)

    Public Property WebSocketContext As WebSocketRequestContext

    Public Overridable Sub OnOpen()
    End Sub

    Public Overridable Sub OnMessage(ByVal message As String)
    End Sub

    Public Overridable Sub OnClose()
    End Sub

    ''' <summary>Sends a text to the other end of this connection.</summary>
    Public Sub Send(ByVal message As String)
        SendText(message)
    End Sub

    ''' <summary>The host opens the connection: its query string and how its texts are sent.</summary>
    Public Sub Open(ByVal QueryString As NameValueCollection, ByVal Sender As Action(Of String))
        WebSocketContext = New WebSocketRequestContext(QueryString)
        SendText = Sender
        OnOpen()
    End Sub

    ''' <summary>Runs a socket that System.Web accepted, until it is closed.</summary>
    Friend Async Function ProcessWebSocketRequestAsync(ByVal context As AspNetWebSocketContext) As Task
        Dim Socket As WebSocket = context.WebSocket
        Open(context.QueryString, Sub(text)
                                      SyncLock Socket
                                          Socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
                                      End SyncLock
                                  End Sub)
        Dim Buffer(16383) As Byte
        Dim Message As New MemoryStream
        Try
            While Socket.State = WebSocketState.Open
                Dim Received As WebSocketReceiveResult = Await Socket.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), CancellationToken.None)
                If Received.MessageType = WebSocketMessageType.Close Then Exit While
                Message.Write(Buffer, 0, Received.Count)
                If Received.EndOfMessage Then
                    OnMessage(Encoding.UTF8.GetString(Message.ToArray()))
                    Message.SetLength(0)
                End If
            End While
        Finally
            OnClose()
        End Try
    End Function
End Class

''' <summary>Connections kept together, to send one text to each.</summary>
Public Class WebSocketCollection
    Inherits ObjectModel.Collection(Of WebSocketHandler)

    Public Sub Broadcast(ByVal message As String)
        For Each Handler As WebSocketHandler In Me.ToList()
            Handler.Send(message)
        Next
    End Sub
End Class

Public Module HttpContextExtensions
    ''' <summary>Accepts the WebSocket request of this context and hands it to the handler.</summary>
    <Extension()>
    Public Sub AcceptWebSocketRequest(ByVal context As HttpContext, ByVal handler As WebSocketHandler)
        context.AcceptWebSocketRequest(AddressOf handler.ProcessWebSocketRequestAsync)
    End Sub
End Module
