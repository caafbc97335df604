''' <summary>
''' data_access.asmx on the MySql_Maria connection cx-maria of company-1, which the configuration server
''' stand-in describes (stubs/HttpStandIns/data.json).
''' </summary>
Public Class DataAccessMariaDbTests
    ''' <summary>
    ''' xUnit makes a new class instance for each Fact, so every test gets its own Site and the
    ''' requests of one test do not share it with another.
    ''' </summary>
    Private ReadOnly Browser As New Site()

    ''' <summary>
    ''' The anonymous type takes the member names GuidCx and Request from the parameters, so the
    ''' posted fields are From, GuidCx, Request and Guid_Company; the answer is given back as its
    ''' text.
    ''' </summary>
    Private Function Query(ByVal Method As String, ByVal Request As String, Optional ByVal GuidCx As String = "cx-maria") As String
        Return Browser.Post("data_access", Method, New With {.From = "test", GuidCx, Request, .Guid_Company = "company-1"}).ToString()
    End Function

    ''' <summary>
    ''' Each table is set up through its own connection id, "cx-setup-" plus the table name, and
    ''' rebuilt from scratch with the rows (1, Paris) and (2, Lyon); the "GO" lines end each batch.
    ''' </summary>
    Private Sub CreateTable(ByVal Name As String)
        Browser.Exec(Browser.ConnectMariaDB("cx-setup-" & Name), "DROP TABLE IF EXISTS " & Name, "GO",
                     "CREATE TABLE " & Name & " (id INT PRIMARY KEY, city VARCHAR(20))", "GO",
                     "INSERT INTO " & Name & " VALUES (1, 'Paris'), (2, 'Lyon')", "GO")
    End Sub

    ''' <summary>
    ''' Every field ReadWrite takes is always posted, and those not given stay empty; as in Query,
    ''' the member names come from the parameter names, and each answer of the returned list is
    ''' turned into its text.
    ''' </summary>
    Private Function ReadWrite(ByVal Optional READ As String = "", ByVal Optional WRITE As String = "", ByVal Optional READLIST As String = "",
                               ByVal Optional READDATAGRID As String = "", ByVal Optional KEY_INDEX As String = "", ByVal Optional PK As String = "") As List(Of String)
        Return Browser.Post("data_access", "ReadWrite", New With {READ, WRITE, READLIST, READDATAGRID, KEY_INDEX, .KEY_PLUGIN = "", PK,
                            .Guid_Company = "company-1", .LOGOUTAGENT = False, .HISTO = ""}).Select(Function(a) a.ToString()).ToList()
    End Function

    <Fact>
    Public Sub Queries_SelectUpdateAndInsert()
        CreateTable("da_people")
        ' UPDATE and INSERT both answer an empty JSON array.
        Assert.Equal("[]", Query("UpdateQuery", "UPDATE da_people SET city = 'Nice' WHERE id = 2"))
        Assert.Equal("[]", Query("InsertQuery", "INSERT INTO da_people VALUES (3, 'Metz')"))
        ' After the two requests, row 2 reads Nice and the new row 3 reads Metz, so ordering by id
        ' gives Paris, Nice, Metz.
        Dim Rows = JArray.Parse(Query("SelectQuery", "SELECT id, city FROM da_people ORDER BY id"))
        Assert.Equal({"Paris", "Nice", "Metz"}, Rows.Select(Function(r) r("city").ToString()))
        ' Inserting id 3 again breaks the primary key, and the database error comes back as text
        ' with code 1022 rather than as rows.
        Assert.StartsWith("An error occured - Error:1022>", Query("InsertQuery", "INSERT INTO da_people VALUES (3, 'Metz')"))
    End Sub

    <Fact>
    Public Sub SearchQuery_FindsRowsLikeAValue()
        CreateTable("da_search")
        ' Search is a JSON array of criteria; "ari" occurs in Paris but not in Lyon, so exactly
        ' one row is expected.
        Dim Found = Browser.Post("data_access", "SearchQuery", New With {.From = "test", .GuidCx = "cx-maria", .Table = "da_search",
                                 .Search = "[{""Search"":""ari"",""Column"":""city""}]", .Guid_Company = "company-1"}).ToString()
        Assert.Equal("Paris", JArray.Parse(Found).Single()("city").ToString())
    End Sub

    <Fact>
    Public Sub UnknownConnection_IsNotInitialized()
        ' A connection id the configuration does not describe gives the initialization failure
        ' text instead of rows.
        Assert.StartsWith("Failed to initialize Cx Cloud server not answering.", Query("SelectQuery", "SELECT 1", "cx-unknown"))
    End Sub

    <Fact>
    Public Sub ReadWrite_ListsAndGridsAnswerRows()
        CreateTable("da_lists")
        ' The key list1 names the request, and the SQL in Fields writes the table name between
        ' HTML-escaped angle brackets; the answer quotes the list name, the table and the rows as
        ' JSON.
        Dim List = ReadWrite(READLIST:="{""list1"":{""Cx"":""cx-maria"",""Table"":""da_lists"",""Fields"":""SELECT city FROM &lt;da_lists&gt; WHERE id = 1""}}")
        Assert.Equal("This query for Cx list1 - da_lists - returns : [{""city"":""Paris""}].", List.Single())
        ' A grid also lists its Columns, and each column name in the SQL is escaped the same way
        ' as the table name.
        Dim Grid = ReadWrite(READDATAGRID:="{""grid1"":{""Cx"":""cx-maria"",""Table"":""da_lists"",""Columns"":[""id"",""city""],""Fields"":""SELECT &lt;id&gt;, &lt;city&gt; FROM &lt;da_lists&gt; ORDER BY id""}}")
        Assert.Equal("This query for Cx grid1 - da_lists - returns : [{""id"":1,""city"":""Paris""},{""id"":2,""city"":""Lyon""}].", Grid.Single())
    End Sub

    <Fact>
    Public Sub ReadWrite_ReadAndWriteRequestsAndAParseError()
        CreateTable("da_records")
        ' READ and WRITE build the plug-in's record requests, which MariaDB does not take as SQL.
        Dim Answers = ReadWrite(READ:="{""cx-maria"":{""da_records"":{""city"":""""}}}", WRITE:="{""cx-maria"":{""da_records"":{""city"":""'Rome'""}}}",
                                KEY_INDEX:="1", PK:="{""cx-maria"":{""da_records"":""id""}}")
        ' One answer comes back for each request: the WRITE one (with SET) first, then the READ
        ' one (with from ... where).
        Assert.Equal(2, Answers.Count)
        Assert.StartsWith("An error occured : 1047. - Error:1047>", Answers(0))
        Assert.Contains("near '- da_records SET <city>,'Rome'| into id VALUES - '1''", Answers(0))
        Assert.Contains("near '<city> from da_records where - into id VALUES - '1''", Answers(1))
        ' A READLIST that is not JSON gives a single parse-error answer.
        Assert.StartsWith("Error trying to parse JSON request - ", ReadWrite(READLIST:="{not json").Single())
    End Sub

    <Fact>
    Public Sub CallWsOnServer_GivesTheContentOrTheErrorStatus()
        ' The site calls its own HeartBeat method through its root address; JsonContent holds that
        ' web service's answer, which the ASP.NET JSON format wraps in a d member.
        Dim Answer = Browser.Post("data_access", "Call_WS_On_Server", New With {.WS_Url = Site.Root & "data_access.asmx", .WS_Method = "HeartBeat", .WS_Params = "{}"})
        Assert.Equal("{""d"":true}", Answer("JsonContent").ToString())
        ' An unknown method gives no content, and ErrorCode carries the HTTP status 500.
        Answer = Browser.Post("data_access", "Call_WS_On_Server", New With {.WS_Url = Site.Root & "data_access.asmx", .WS_Method = "NoSuchMethod", .WS_Params = "{}"})
        Assert.Equal("500", Answer("ErrorCode").ToString())
    End Sub

    <Fact>
    Public Sub GetUrlContent_GivesAPageOrTheError()
        ' The page comes back unchanged, so it must equal the file on disk byte for byte as text.
        Dim Page = Browser.Post("data_access", "Get_URL_Content", New With {.URL = Site.Root & "HTML_TEMPLATE/Init/robots.txt"}).ToString()
        Assert.Equal(File.ReadAllText(Path.Combine(Site.SiteFolder, "HTML_TEMPLATE/Init/robots.txt")), Page)
        ' A URL that gives no page yields an error text instead of throwing.
        Assert.StartsWith("An error occured : ", Browser.Post("data_access", "Get_URL_Content", New With {.URL = "http://127.0.0.1:9/"}).ToString())
    End Sub
End Class
