' Host of the HTTP stand-ins for the servers this code calls and that cannot be had here: one listener
' on 127.0.0.1:9100, each stand-in under its own path. Their data come from the JSON file given as
' argument (data.json beside this file) and live in memory while the program runs.
Imports System.Collections.Specialized
Imports System.Text
Imports System.Threading

Module Program

    ''' <summary>The data file's content; every stand-in reads and changes it under SyncLock Data.</summary>
    Public Data As JObject

    Sub Main(ByVal args As String())
        Data = JObject.Parse(File.ReadAllText(args(0)))
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://127.0.0.1:9100/")
        Listener.Start()
        Console.WriteLine("HTTP stand-ins on http://127.0.0.1:9100/")
        While True
            Dim Context As HttpListenerContext = Listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Handle(Context))
        End While
    End Sub

    Private Sub Handle(ByVal Context As HttpListenerContext)
        Dim Request As New StandInRequest(Context.Request)
        Dim Answer As StandInAnswer
        Try
            SyncLock Data
                Select Case Request.Segments(0).ToLower()
                    Case "desktop" : Answer = ConfigServer.Answer(Request)
                    Case "nixxis" : Answer = NixxisServer.Answer(Request)
                    Case "icr" : Answer = IcrServer.Answer(Request)
                    Case "collab" : Answer = CollabServer.Answer(Request)
                    Case "sms" : Answer = SmsProvider.Answer(Request)
                    Case Else : Answer = StandInAnswer.Status(404, "Not Found")
                End Select
            End SyncLock
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Answer = StandInAnswer.Status(500, "Internal Server Error", ex.Message)
        End Try
        Console.WriteLine(Request.Method & " " & Context.Request.Url.PathAndQuery & " -> " & Answer.StatusCode.ToString())
        Try
            Context.Response.StatusCode = Answer.StatusCode
            Context.Response.StatusDescription = Answer.StatusDescription
            For Each Name As String In Answer.Headers
                Context.Response.Headers(Name) = Answer.Headers(Name)
            Next
            Dim Body As Byte() = Encoding.UTF8.GetBytes(Answer.Body)
            Context.Response.ContentType = Answer.ContentType
            Context.Response.ContentLength64 = Body.Length
            Context.Response.OutputStream.Write(Body, 0, Body.Length)
            Context.Response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
    End Sub

End Module

''' <summary>What a stand-in needs of a request: path segments, query, form fields, body, bearer token.</summary>
Public Class StandInRequest
    Public ReadOnly Method As String
    Public ReadOnly Segments As String()
    Public ReadOnly Query As NameValueCollection
    Public ReadOnly Body As String
    Public ReadOnly Bearer As String

    Public Sub New(ByVal Request As HttpListenerRequest)
        Method = Request.HttpMethod
        Segments = Request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
        Query = Web.HttpUtility.ParseQueryString(Request.Url.Query)
        Using Reader As New StreamReader(Request.InputStream, Encoding.UTF8)
            Body = Reader.ReadToEnd()
        End Using
        Dim Authorization As String = If(Request.Headers("Authorization"), String.Empty)
        Bearer = If(Authorization.StartsWith("Bearer "), Authorization.Substring(7), String.Empty)
    End Sub

    ''' <summary>The body read as form fields (name=value&amp;...).</summary>
    Public Function Form() As NameValueCollection
        Return Web.HttpUtility.ParseQueryString(Body)
    End Function
End Class

Public Class StandInAnswer
    Public StatusCode As Integer = 200
    Public StatusDescription As String = "OK"
    Public ContentType As String = "application/json"
    Public Body As String = String.Empty
    Public Headers As New NameValueCollection

    Public Shared Function Json(ByVal Content As JToken) As StandInAnswer
        Return New StandInAnswer With {.Body = Content.ToString(Newtonsoft.Json.Formatting.None)}
    End Function

    Public Shared Function Text(ByVal Content As String) As StandInAnswer
        Return New StandInAnswer With {.Body = Content, .ContentType = "text/plain"}
    End Function

    Public Shared Function Status(ByVal Code As Integer, ByVal Description As String, Optional ByVal Content As String = "") As StandInAnswer
        Return New StandInAnswer With {.StatusCode = Code, .StatusDescription = Description, .Body = Content, .ContentType = "text/plain"}
    End Function
End Class
