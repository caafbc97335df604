Imports Microsoft.Web.WebSockets
Imports System.Web
Imports System.Configuration

Namespace webSocketsEscriptRun
''' <summary>
''' Admits WebSocket connections only from allowed hosts. When the "LimitServerAnalyse" setting is
''' missing or empty, every host passes. Otherwise the request's lowercased host:port must occur as
''' a substring of that setting, or an error is logged. Allowed WebSocket requests are handed to a
''' new TestWebSocketHandler.
''' </summary>
Public Class WSHttpHandler

    Implements System.Web.IHttpHandler

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest

        Dim Verif_Authorize As Boolean = True
        Dim Current_Server As String = context.Request.Url.Authority.ToLower
        Dim Web_Config_Critere = System.Configuration.ConfigurationManager.AppSettings("LimitServerAnalyse")


        If Web_Config_Critere = String.Empty Then
            Verif_Authorize = True
        Else
            ' The search is case-sensitive and Authority is lowercased, so the listed hosts must
            ' be lowercase. For example, "localhost:8080" matches the setting
            ' "srv1;localhost:8080".
            Verif_Authorize = (Web_Config_Critere.IndexOf(Current_Server) >= 0)
        End If

        If Verif_Authorize = False Then
            log4net.LogManager.GetLogger("generalInfoLogger").Error("url : " & Current_Server & " ne fait pas parti de " & System.Configuration.ConfigurationManager.AppSettings("LimitServerAnalyseTechnicalEmail"))
        Else
            If context.IsWebSocketRequest Then
                ' A plain HTTP request to an allowed host falls through with nothing written.
                context.AcceptWebSocketRequest(New TestWebSocketHandler())
            End If
        End If

    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' ASP.NET creates a new handler instance for each request.
            Return False
        End Get

    End Property


End Class
End Namespace
