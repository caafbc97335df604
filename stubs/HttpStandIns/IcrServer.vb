' Stand-in for an ICR REST server (path /icr), written from PluginICR's calls: users, the database
' description and the records of the data file's "icr" part.
Imports System.Text.RegularExpressions

Public Module IcrServer

    Private ReadOnly Tokens As New HashSet(Of String)

    Private Function Icr() As JObject
        Return CType(Data("icr"), JObject)
    End Function

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Dim Resource As String = String.Join("/", Request.Segments.Skip(1))
        If Resource = "auth/login" AndAlso Request.Method = "POST" Then Return Login(Request.Form())
        If Not Tokens.Contains(Request.Bearer) Then Return StandInAnswer.Status(401, "Unauthorized")

        Select Case Resource
            Case "db/describe"
                Return StandInAnswer.Json(Icr()("describe"))
            Case "data/find"
                Dim Found = Icr()("records").FirstOrDefault(Function(r) CStr(r("c_id")) = Request.Query("where"))
                Return StandInAnswer.Json(New JObject(New JProperty("tables", If(Found, New JObject())), New JProperty("views", String.Empty),
                                                      New JProperty("totalRecords", New JObject(New JProperty("totalRecords", If(Found Is Nothing, 0, 1))))))
            Case "data/save"
                Return Save(Request)
        End Select
        Return StandInAnswer.Status(404, "Not Found")
    End Function

    Private Function Login(ByVal Form As Specialized.NameValueCollection) As StandInAnswer
        Dim User = Icr()("users").FirstOrDefault(Function(u) CStr(u("user")) = Form("user") AndAlso CStr(u("password")) = Form("password"))
        If User Is Nothing Then Return StandInAnswer.Status(401, "Unauthorized", "{""message"":""Invalid credentials""}")
        Dim Token = Guid.NewGuid().ToString("N")
        Tokens.Add(Token)
        Return StandInAnswer.Json(New JObject(New JProperty("token", Token)))
    End Function

    ''' <summary>One field of a record: name or "name", then 'text', "text" or a bare value.</summary>
    Private ReadOnly Field As New Regex("\G,?(?:""(\w+)""|(\w+)):(?:'((?:[^'\\]|\\.)*)'|""((?:[^""\\]|\\.)*)""|([^,'""]*))")

    ''' <summary>
    ''' A form field f_Records=[{c_id:'1',name:'value',"name":"value",...}] (quoted values take backslash
    ''' escapes): creates the record of that c_id or updates it, and answers the records saved.
    ''' </summary>
    Private Function Save(ByVal Request As StandInRequest) As StandInAnswer
        Dim Sent As String = If(Request.Form()("f_Records"), String.Empty)
        If Not (Sent.StartsWith("[{") AndAlso Sent.EndsWith("}]")) Then Return StandInAnswer.Status(400, "Bad Request", "{""message"":""f_Records expected""}")
        Dim Inner As String = Sent.Substring(2, Sent.Length - 4)
        Dim Fields As New JObject
        Dim Read As Integer = 0
        For Each Pair As Match In Field.Matches(Inner)
            Dim Name = Pair.Groups.Cast(Of Group)().Skip(1).Take(2).First(Function(g) g.Success).Value
            Fields(Name) = Regex.Replace(Pair.Groups.Cast(Of Group)().Skip(3).First(Function(g) g.Success).Value, "\\(.)", "$1")
            Read = Pair.Index + Pair.Length
        Next
        If Read <> Inner.Length Then Return StandInAnswer.Status(400, "Bad Request", "{""message"":""malformed record""}")
        If CStr(Fields("c_id")) = String.Empty Then Return StandInAnswer.Status(400, "Bad Request", "{""message"":""c_id expected""}")
        Dim Records = CType(Icr()("records"), JArray)
        Dim Existing = CType(Records.FirstOrDefault(Function(r) CStr(r("c_id")) = CStr(Fields("c_id"))), JObject)
        If Existing Is Nothing Then
            Existing = Fields
            Records.Add(Existing)
        Else
            Existing.Merge(Fields)
        End If
        Return StandInAnswer.Json(New JObject(New JProperty("success", True), New JProperty("records", New JArray(Existing))))
    End Function

End Module
