Imports Newtonsoft.Json

''' <summary>
''' Calls the site's services as a browser script does: POST of the parameters as JSON, the session
''' cookie kept; gives the answer's "d".
''' </summary>
Public Class Site
    Public Const Root As String = "http://127.0.0.1:8080/"
    Public Shared ReadOnly SiteFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../eScriptRun/src"))
    Private ReadOnly Cookies As New CookieContainer()

    Public Function Post(ByVal Service As String, ByVal Method As String, Optional ByVal Parameters As Object = Nothing) As JToken
        Dim Request As HttpWebRequest = CType(WebRequest.Create(Root & Service & ".asmx/" & Method), HttpWebRequest)
        Request.Method = "POST"
        Request.ContentType = "application/json; charset=utf-8"
        Request.CookieContainer = Cookies
        Request.Timeout = 60000
        Using Writer As New StreamWriter(Request.GetRequestStream())
            Writer.Write(If(Parameters Is Nothing, "{}", JsonConvert.SerializeObject(Parameters)))
        End Using
        Try
            Using Response = Request.GetResponse(), Reader As New StreamReader(Response.GetResponseStream())
                Return JObject.Parse(Reader.ReadToEnd())("d")
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using Reader As New StreamReader(ex.Response.GetResponseStream())
                Throw New Exception(Method & " failed: " & Reader.ReadToEnd(), ex)
            End Using
        End Try
    End Function

    ''' <summary>A value of the site's web.config appSettings.</summary>
    Public Shared Function Setting(ByVal Key As String) As String
        Dim Config = XDocument.Load(Path.Combine(SiteFolder, "web.config"))
        Return Config.Descendants("add").First(Function(e) e.Attribute("key").Value = Key).Attribute("value").Value
    End Function

    ''' <summary>InitExterne's list of answers for these data sources, and the token of each that connected.</summary>
    Public Function InitExterne(ByVal ParamArray Sources As Object()) As List(Of String)
        Dim Answer As String = Post("setup", "InitExterne", New With {.ListCx = JsonConvert.SerializeObject(Sources)})
        Return JArray.Parse(Answer).Select(Function(Item) CStr(Item("Content"))).ToList()
    End Function

    ''' <summary>The site's MariaDB database as a MySql_Maria data source.</summary>
    Public Shared Function MariaDB(ByVal Guid_Cx As String, Optional ByVal Password As String = "escript") As Object
        Return New With {Guid_Cx, .Access_Plugin = "MySql_Maria", .Catalog = "escriptrun", .Server = "127.0.0.1",
                         .Cx_User = "escript", .Cx_Pwd = Password, .Designation = "Back end data"}
    End Function

    ''' <summary>Connects the site's MariaDB database through InitExterne; gives its token.</summary>
    Public Function ConnectMariaDB(ByVal Guid_Cx As String) As String
        Return Token(InitExterne(MariaDB(Guid_Cx))(0))
    End Function

    ''' <summary>Runs a SQL script on a connected data source (CheckExecSqlScript with Exec).</summary>
    Public Sub Exec(ByVal Token As String, ByVal ParamArray Lines As String())
        Assert.Equal("{}", Post("setup", "CheckExecSqlScript", New With {.token = Token, .Script = String.Join(vbLf, Lines), .Exec = True}).ToString())
    End Sub

    Public Shared Function Token(ByVal Content As String) As String
        Return Regex.Match(Content, "<GUID> :(.*?)</GUID>").Groups(1).Value
    End Function
End Class
