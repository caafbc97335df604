' Stand-in for a NIXXIS REST server (path /nixxis), written from PluginNIXXIS's calls: users, tables and
' records from the data file's "nixxis" part. A user holds one token at a time: a new sign-in ends the
' previous one, whose calls are then answered 401.
Imports System.Text.RegularExpressions

Public Module NixxisServer

    Private ReadOnly Tokens As New Dictionary(Of String, String)

    Private Function Nixxis() As JObject
        Return CType(Data("nixxis"), JObject)
    End Function

    Private Function Table(ByVal Name As String) As JObject
        Return CType(Nixxis()("tables").FirstOrDefault(Function(t) CStr(t("TABLE_NAME")) = Name), JObject)
    End Function

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Dim Resource As String = Request.Segments.ElementAtOrDefault(1)
        If Resource = "Authenticate" AndAlso Request.Method = "POST" Then Return Authenticate(Request.Form())
        If Not Tokens.ContainsValue(Request.Bearer) OrElse Request.Bearer = String.Empty Then Return StandInAnswer.Status(401, "Unauthorized")

        Select Case Resource
            Case "AllTables"
                If Request.Method = "POST" Then Return Search(Request.Form())
                Return StandInAnswer.Json(New JArray(Nixxis()("tables").Select(Function(t) New JObject(New JProperty("TABLE_NAME", t("TABLE_NAME")), New JProperty("TABLE_DESCRIPTION", t("TABLE_DESCRIPTION"))))))
            Case "TableColumns"
                Dim Found = Table(Request.Segments.ElementAtOrDefault(2))
                If Found Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
                Return StandInAnswer.Json(Found("columns"))
            Case "Table"
                Dim Found = Table(Request.Segments.ElementAtOrDefault(2))
                If Found Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
                Return Record(Request, Found)
        End Select
        Return StandInAnswer.Status(404, "Not Found")
    End Function

    Private Function Authenticate(ByVal Form As Specialized.NameValueCollection) As StandInAnswer
        Dim User = Nixxis()("users").FirstOrDefault(Function(u) CStr(u("email")) = Form("email") AndAlso CStr(u("password")) = Form("password"))
        If User Is Nothing OrElse Form("grant_type") <> "password" Then Return StandInAnswer.Status(400, "Bad Request", "{""error"":""invalid_grant""}")
        Tokens(Form("email")) = Guid.NewGuid().ToString("N")
        Return StandInAnswer.Json(New JObject(New JProperty("access_token", Tokens(Form("email"))), New JProperty("token_type", "bearer")))
    End Function

    ''' <summary>GET, PUT (update) of /Table/{table}/{id}; POST /Table/{table} creates a record.</summary>
    Private Function Record(ByVal Request As StandInRequest, ByVal Found As JObject) As StandInAnswer
        Dim Key As String = CStr(Found("key"))
        Dim Records = CType(Found("records"), JArray)
        Dim Id As String = Request.Segments.ElementAtOrDefault(3)
        If Request.Method = "POST" AndAlso Id Is Nothing Then
            Dim Created As New JObject(New JProperty(Key, Guid.NewGuid().ToString()))
            SetFields(Created, Request.Body)
            Records.Add(Created)
            Dim Result = StandInAnswer.Json(Created)
            Result.StatusCode = 201
            Result.StatusDescription = "Created"
            Result.Headers("Location") = "/nixxis/Table/" & CStr(Found("TABLE_NAME")) & "/" & CStr(Created(Key))
            Return Result
        End If
        Dim Existing = CType(Records.FirstOrDefault(Function(r) CStr(r(Key)) = Id), JObject)
        If Existing Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
        If Request.Method = "PUT" Then SetFields(Existing, Request.Body)
        Return StandInAnswer.Json(Existing)
    End Function

    ''' <summary>The fields of a body "SELECT[Name]='value',[Other]='value' " decoded in the reverse order of the plug-in's encoding.</summary>
    Private Sub SetFields(ByVal Target As JObject, ByVal Body As String)
        For Each Field As Match In Regex.Matches(Body, "\[([^\]]+)\]='((?:[^']|'')*)'")
            Target(Field.Groups(1).Value) = Field.Groups(2).Value.Replace("''", "'").Replace("&ECHARENCOD3;", "&").Replace("&ECHARENCOD2;", "?").Replace("&ECHARENCOD1;", "%")
        Next
    End Sub

    ''' <summary>
    ''' The search form: inputfields "SELECT'Name]" Like "value",'Other]" is Not null " (every condition
    ''' must hold; % and _ are wildcards of Like), outputfields "'Name]",'Other]"" the columns answered.
    ''' </summary>
    Private Function Search(ByVal Form As Specialized.NameValueCollection) As StandInAnswer
        Const Condition As String = "'([^\]]+)\]"" (?:is Not null|Like ""([^""]*)"")"
        Dim Found = Table(Form("tableName"))
        If Found Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
        Dim Inputs = Regex.Match(If(Form("inputfields"), String.Empty), "^SELECT((?:" & Condition & ")(?:,(?:" & Condition & "))*)? $")
        Dim Outputs = Regex.Match(If(Form("outputfields"), String.Empty), "^(?:'[^\]]+\]""(?:,'[^\]]+\]"")*)? ?$")
        If Not Inputs.Success OrElse Not Outputs.Success Then Return StandInAnswer.Status(400, "Bad Request")
        Dim Conditions = Regex.Matches(Inputs.Groups(1).Value, Condition).Cast(Of Match)().ToList()
        Dim Columns = Regex.Matches(Outputs.Value, "'([^\]]+)\]""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Dim Rows As New JArray
        For Each Row As JObject In Found("records")
            Dim Holds = Conditions.All(Function(c)
                                           Dim Value = CStr(Row(c.Groups(1).Value))
                                           If Value Is Nothing Then Return False
                                           Return Not c.Groups(2).Success OrElse Regex.IsMatch(Value, "^" & Regex.Escape(c.Groups(2).Value).Replace("%", ".*").Replace("_", ".") & "$", RegexOptions.IgnoreCase)
                                       End Function)
            If Holds Then Rows.Add(New JObject(Columns.Select(Function(c) New JProperty(c, Row(c)))))
        Next
        Return StandInAnswer.Text("{""rows"": " & Rows.ToString(Newtonsoft.Json.Formatting.None) & ",""columns"":" & New JArray(Columns).ToString(Newtonsoft.Json.Formatting.None) & "}")
    End Function

End Module
