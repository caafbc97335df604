' Stand-in for the host (IIS) of eScriptRun's WebSocket handler: Mono's System.Web cannot accept
' WebSockets, so this console program plays the host's part. It reads commands on standard input,
'   open NAME QUERY    a connection NAME opens with that query string (c=...&h=...)
'   send NAME TEXT     connection NAME sends a text
'   close NAME         connection NAME closes
' drives TestWebSocketHandler as the host would (OnOpen during a request from 127.0.0.1, OnMessage,
' OnClose), and prints "NAME < TEXT" for each text a connection is sent.
Imports System.Web
Imports System.Web.Hosting
Imports eScriptRun.webSocketsEscriptRun

Module Program

    Sub Main()
        Host.Run(Console.In, Console.Out)
    End Sub

End Module

Public Module Host

    ''' <summary>Carries out the commands, writing to Output each text a connection is sent.</summary>
    Public Sub Run(ByVal Commands As TextReader, ByVal Output As TextWriter)
        ' The application's roots, as a host gives them.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        Dim Connections As New Dictionary(Of String, TestWebSocketHandler)
        Dim Line As String = Commands.ReadLine()
        While Line IsNot Nothing
            Dim Parts As String() = Line.Split(New Char() {" "c}, 3)
            Dim Name As String = Parts.ElementAtOrDefault(1)
            Select Case Parts(0)
                Case "open"
                    Dim Query As String = If(Parts.ElementAtOrDefault(2), String.Empty)
                    Dim Handler As New TestWebSocketHandler()
                    Connections(Name) = Handler
                    HttpContext.Current = New HttpContext(New Request(Query))
                    Handler.Open(HttpUtility.ParseQueryString(Query), Sub(Text)
                                                                          Output.WriteLine(Name & " < " & Text)
                                                                          Output.Flush()
                                                                      End Sub)
                    HttpContext.Current = Nothing
                Case "send"
                    Connections(Name).OnMessage(If(Parts.ElementAtOrDefault(2), String.Empty))
                Case "close"
                    Connections(Name).OnClose()
                    Connections.Remove(Name)
            End Select
            Line = Commands.ReadLine()
        End While
    End Sub

End Module

''' <summary>A request from 127.0.0.1 to this application, whose virtual paths map under its folder.</summary>
Public Class Request
    Inherits SimpleWorkerRequest

    Public Sub New(ByVal Query As String)
        MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, "ws", Query, TextWriter.Null)
    End Sub

    Public Overrides Function MapPath(ByVal VirtualPath As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, VirtualPath.TrimStart("/"c))
    End Function
End Class
