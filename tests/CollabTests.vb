''' <summary>
''' Collab data sources and Collab calls, on the Collab server stand-in (stubs/HttpStandIns, /collab):
''' setup with the designer's account, data_access on connection cx-collab of company-1.
''' </summary>
Public Class CollabTests
    Private Const Api As String = "http://127.0.0.1:9100/collab"
    Private ReadOnly Browser As New Site()

    ''' <summary>
    ''' Only Guid_Cx and the client secret vary between sources, so the setup test's second source
    ''' differs from the first only in its id and its secret "wrong".
    ''' </summary>
    Private Shared Function Source(ByVal Guid_Cx As String, ByVal Secret As String) As Object
        Return New With {Guid_Cx, .Access_Plugin = "COLLAB", .Catalog = "escript-client;" & Secret, .Server = "contacts", .Cx_User = "designer", .Cx_Pwd = "collab-designer-pass",
                         .Ws_Addr = Api, .Path_Sentence = "tenant-1;" & Api & "/_api/?site=main;1;10", .Designation = "Collaboration"}
    End Function

    ''' <summary>
    ''' PK names "id" as the key column of query [SYSTEMCOLLABID].1.10 on cx-collab. Single makes
    ''' the test fail unless the answer holds exactly one element.
    ''' </summary>
    Private Function ReadWrite(ByVal READ As String, ByVal WRITE As String) As String
        Return Browser.Post("data_access", "ReadWrite", New With {READ, WRITE, .READLIST = "", .READDATAGRID = "", .KEY_INDEX = "5", .KEY_PLUGIN = "",
                            .PK = "{""cx-collab"":{""[SYSTEMCOLLABID].1.10"":""id""}}", .Guid_Company = "company-1", .LOGOUTAGENT = False, .HISTO = ""}).Single().ToString()
    End Function

    ''' <summary>
    ''' Only the client secret varies between calls. The answer text is returned unparsed so that
    ''' tests can check both a token and an error body.
    ''' </summary>
    Private Function Token(ByVal Secret As String) As String
        Return Browser.Post("data_access", "Get_COLLAB_Token", New With {.collab_API_Url = Api, .collab_client_id = "escript-client", .collab_client_secret = Secret, .collab_scope = "contacts",
                            .collab_tenant = "tenant-1", .collab_grant_type = "password", .collab_username = "agent", .collab_password = "collab-agent-pass"}).ToString()
    End Function

    <Fact>
    Public Sub Setup_ConnectsAndReadsTheSchematic()
        ' Answers come back in the order of the sources: the first for the right secret, the
        ' second for "wrong".
        Dim Answers = Browser.InitExterne(Source("collab-setup", "collab-secret"), Source("collab-badsecret", "wrong"))
        ' One table a contact list: two for service 1, one for service 2.
        Assert.Matches("<PLUGIN> : COLLAB</PLUGIN> <NB_TABLES>3</NB_TABLES>.*<STATUS>OK</STATUS>", Answers(0))
        ' (?s) lets .* cross line breaks, so the error code and the KO status may sit on different
        ' lines of the answer.
        Assert.Matches("(?s)<ERROR_CODE>10</ERROR_CODE>.*<STATUS>KO</STATUS>", Answers(1))

        ' The schematic is requested with the token taken from the first, successful setup answer.
        Dim Schematic = Browser.Post("setup", "GetDBSchematic", New With {.token = Site.Token(Answers(0))}).ToString()
        Assert.StartsWith("""Json_DataKeyMapping"": [", Schematic)
        ' Each column is an object keyed by its name. In the next assert the key Campaign and its
        ' ColumnName "Winter campaign" differ, and the closing ] shows that Campaign is the last
        ' entry.
        Assert.Contains("""Customers"":{""ColumnName"":""Customers"",""Type"":""True"",""ColumnType"":""int"",""Displayable"":""""}", Schematic)
        Assert.Contains("""Campaign"":{""ColumnName"":""Winter campaign"",""Type"":""False"",""ColumnType"":""Date"",""Displayable"":""""}]", Schematic)
    End Sub

    <Fact>
    Public Sub ReadWrite_ReadsAContactAndWritesToTheIdTheCallNames()
        ' The fields are sent with empty values in READ, and the answer fills them in, here
        ' FirstName Ann and Phone 0102030405.
        Dim Read = ReadWrite("{""cx-collab"":{""[SYSTEMCOLLABID].1.10"":{""FirstName"":"""",""Phone"":""""}}}", "")
        ' The comparison is exact, so the four tabs before each entry are part of the expected
        ' text.
        Assert.Equal("Cx cx-collab - query [SYSTEMCOLLABID].1.10 - answer : {""Data_Collab"":[" & vbTab & vbTab & vbTab & vbTab & "{""Name"": ""FirstName"", ""Value"": ""Ann""}," &
                     vbTab & vbTab & vbTab & vbTab & "{""Name"": ""Phone"", ""Value"": ""0102030405""}]}.", Read)
        ' The hidden string between the id and the key value is empty here, so the update names contact 55.
        Dim Written = ReadWrite("", "{""cx-collab"":{""[SYSTEMCOLLABID].1.10"":{""Phone"":""0999""}}}")
        Assert.StartsWith("An error occured : J29u6. - Error [J29u6]: The remote server returned an error: (404) Not Found.", Written)
        ' ContactListCol and the value 10 match the column name and the last number of the key
        ' [SYSTEMCOLLABID].1.10.
        Assert.Contains("&ContactListID=10&id=55&ContactListCol=SYSTEMCOLLABID&", Written)
        Assert.Contains("{""DataToSave"":{""Phone"":""0999"",", Written)
    End Sub

    <Fact>
    Public Sub GetCollabToken_GivesTheServiceAnswer()
        ' A 32-digit hex access token marks a granted request. The trailing comma only requires
        ' more fields to follow it.
        Assert.Matches("^\{""access_token"":""[0-9a-f]{32}"",", Token("collab-secret"))
        ' With the wrong secret, the service's error body is returned as it is, not wrapped in an
        ' error message.
        Assert.Equal("{""error"":""invalid_grant""}", Token("wrong"))
    End Sub

    <Fact>
    Public Sub CollabReads_AnswerWithAGoodTokenAndRefuseAnotherOne()
        Dim Good = CStr(JObject.Parse(Token("collab-secret"))("access_token"))
        ' The same three calls run once with the token just obtained and once with a made-up one.
        For Each Bearer In {Good, "refused-token"}
            Dim Contact = Browser.Post("data_access", "Get_COLLAB_Contact", New With {.collab_API_Url = Api, .collab_API_Token = Bearer, .collab_tenantId = "tenant-1", .collab_serviceid = "1",
                                       .collab_contactlistid = "11", .collab_id = "7", .collab_isincontactmanagement = "FirstName,LastName", .collab_apiversion = "2.0"}).ToString()
            Dim Lists = Browser.Post("data_access", "Get_COLLAB_ContactList", New With {.collab_API_Url = Api, .collab_API_Token = Bearer, .collab_tenantId = "tenant-1", .collab_serviceid = "2",
                                     .collab_isincontactmanagement = "ID,Name", .collab_apiversion = "2.0"}).ToString()
            Dim Outcomes = Browser.Post("data_access", "Get_COLLAB_BusinessOutcomes", New With {.collab_API_Url = Api, .collab_API_Token = Bearer, .collab_tenantId = "tenant-1", .collab_serviceid = "1",
                                        .collab_apiversion = "2.0"}).ToString()
            If Bearer = Good Then
                Assert.Equal("{""FirstName"":""Bob"",""LastName"":""Durand""}", JObject.Parse(Contact).ToString(Newtonsoft.Json.Formatting.None))
                Assert.Equal("{""content"":[{""ID"":20,""Name"":""Campaign""}]}", Lists)
                ' Order matters here: the outcomes must come back as Sale, then Call back.
                Assert.Equal({"Sale", "Call back"}, JObject.Parse(Outcomes)("content").Select(Function(o) o("name").ToString()))
            Else
                Assert.Equal("An error occured : Unauthorized.Unauthorized@ESCRIPTRUN@", Contact)
                ' The contact-list call reports the 401 as the remote server's error text, unlike
                ' the other two calls, which give "Unauthorized". All three end with @ESCRIPTRUN@.
                Assert.Equal("An error occured Lient_SQL_Query: The remote server returned an error: (401) Unauthorized.@ESCRIPTRUN@", Lists)
                Assert.Equal("An error occured : Unauthorized.Unauthorized@ESCRIPTRUN@", Outcomes)
            End If
        Next
    End Sub
End Class
