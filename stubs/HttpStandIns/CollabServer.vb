' Stand-in for a Collab server (path /collab), written from PluginCollab's and data_access's Get_COLLAB_
' calls: the token service (/token), the contact service (/_VTI_BIN/ContactService/... and /_api/...)
' and the contact REST API (/{tenant}/contact/v2.0/enterprise/sites/...), on the services, contact
' lists and contacts of the data file's "collab" part. Some strings the plug-in sends are hidden and
' come empty: the calls are taken as they come.
Imports System.Text.RegularExpressions

Public Module CollabServer

    Private ReadOnly Tokens As New HashSet(Of String)

    Private Function Collab() As JObject
        Return CType(Data("collab"), JObject)
    End Function

    Private Function Site(ByVal ServiceID As String) As JObject
        Return CType(Collab()("sites").FirstOrDefault(Function(s) CStr(s("ServiceID")) = ServiceID), JObject)
    End Function

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Dim Resource As String = Request.Segments.ElementAtOrDefault(1)
        If Resource = "token" AndAlso Request.Method = "POST" Then Return Token(Request)
        If Not Tokens.Contains(Request.Bearer) Then Return StandInAnswer.Status(401, "Unauthorized")

        Select Case Resource
            Case "_VTI_BIN"
                ' op=GetListServicesByTenant: the services of a tenant.
                Dim Services = Collab()("sites").Where(Function(s) CStr(s("tenant")) = Request.Query("tenant"))
                Return Xml(New JArray(Services.Select(Function(s) New JObject(New JProperty("ServiceID", s("ServiceID")), New JProperty("ServiceType", s("ServiceType"))))))
            Case "_api"
                Dim Found = Site(Request.Query("ServiceID"))
                If Found Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
                If Request.Query("id") Is Nothing Then
                    ' op=GetAllContactLists
                    Dim Lists = CType(Found("contactLists"), JArray)
                    Return StandInAnswer.Json(New JObject(New JProperty("Number", Lists.Count), New JProperty("NextPage", String.Empty), New JProperty("xmlresponse", Lists)))
                End If
                Dim Contact = Found("contacts").FirstOrDefault(Function(c) CStr(c("ContactListID")) = Request.Query("ContactListID") AndAlso CStr(c("id")) = Request.Query("id"))
                If Contact Is Nothing Then Return StandInAnswer.Status(404, "Not Found")
                If Request.Method = "PATCH" Then
                    ' Only string-valued fields written as "name":"value" in the PATCH body are
                    ' applied, and their backslash escapes are stored as written. A JSON parser
                    ' would also take numbers, booleans and nested values, and would unescape the
                    ' strings.
                    For Each Field As Match In Regex.Matches(Request.Body, """(\w+)"":""((?:[^""\\]|\\.)*)""")
                        Contact(Field.Groups(1).Value) = Field.Groups(2).Value
                    Next
                    Return StandInAnswer.Json(Contact)
                End If
                Return Xml(New JObject(CType(Contact, JObject).Properties().Select(Function(p) New JProperty(p.Name, New JObject(New JProperty("Value", p.Value))))))
        End Select
        ' /{tenant}/contact/v2.0/enterprise/sites/{ServiceID}/...
        Dim Path = Request.Segments.Skip(2).ToArray()
        If Path.Length < 5 OrElse String.Join("/", Path.Take(4)) <> "contact/v2.0/enterprise/sites" Then Return StandInAnswer.Status(404, "Not Found")
        Dim Service = Site(Path(4))
        If Service Is Nothing OrElse CStr(Service("tenant")) <> Resource Then Return StandInAnswer.Status(404, "Not Found")
        Select Case String.Join("/", Path.Skip(5))
            Case "contactlists"
                Return Content(Service("contactLists"), Request.Query("$select"))
            Case "activity/businessoutcomes"
                Return Content(Service("businessOutcomes"), String.Empty)
        End Select
        If Path.Length = 9 AndAlso Path(5) = "contactlists" AndAlso Path(7) = "contacts" Then
            Dim Contact = Service("contacts").FirstOrDefault(Function(c) CStr(c("ContactListID")) = Path(6) AndAlso CStr(c("id")) = Path(8))
            If Contact IsNot Nothing Then Return Content(Contact, Request.Query("$select"))
        End If
        Return StandInAnswer.Status(404, "Not Found")
    End Function

    ''' <summary>The token for a known client and user of the tenant (form fields).</summary>
    Private Function Token(ByVal Request As StandInRequest) As StandInAnswer
        Dim Field = Request.Form()
        Dim Client = Collab()("clients").FirstOrDefault(Function(c) CStr(c("client_id")) = Field("client_id") AndAlso CStr(c("client_secret")) = Field("client_secret"))
        Dim User = Collab()("users").FirstOrDefault(Function(u) CStr(u("tenant")) = Field("tenant") AndAlso CStr(u("username")) = Field("username") AndAlso CStr(u("password")) = Field("password"))
        If Client Is Nothing OrElse User Is Nothing OrElse Field("grant_type") <> "password" Then Return StandInAnswer.Status(400, "Bad Request", "{""error"":""invalid_grant""}")
        Dim Issued = Guid.NewGuid().ToString("N")
        Tokens.Add(Issued)
        Return StandInAnswer.Json(New JObject(New JProperty("access_token", Issued), New JProperty("token_type", "bearer"), New JProperty("expires_in", 3600)))
    End Function

    Private Function Xml(ByVal Response As JToken) As StandInAnswer
        Return StandInAnswer.Json(New JObject(New JProperty("xmlresponse", Response)))
    End Function

    ''' <summary>{"content": ...}, keeping the fields named in $select (comma-separated) when there is one.</summary>
    Private Function Content(ByVal Value As JToken, ByVal SelectFields As String) As StandInAnswer
        If Not String.IsNullOrEmpty(SelectFields) Then
            Dim Names = SelectFields.Split(","c).Select(Function(n) n.Trim()).ToList()
            Dim Keep = Function(o As JToken) New JObject(CType(o, JObject).Properties().Where(Function(p) Names.Contains(p.Name)))
            Value = If(TypeOf Value Is JArray, New JArray(Value.Select(Keep)), Keep(Value))
        End If
        Return StandInAnswer.Json(New JObject(New JProperty("content", Value)))
    End Function

End Module
