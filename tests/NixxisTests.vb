''' <summary>
''' NIXXIS data sources, on the NIXXIS server stand-in (stubs/HttpStandIns, /nixxis): setup with the
''' designer's account, data_access on connection cx-nixxis of company-1 with the agent's account.
''' </summary>
Public Class NixxisTests
    Private Const Server As String = "http://127.0.0.1:9100/nixxis"
    Private ReadOnly Browser As New Site()

    ''' <summary>
    ''' Only the connection id and the password change between sources; the account is the
    ''' designer's.
    ''' </summary>
    Private Shared Function Source(ByVal Guid_Cx As String, ByVal Password As String) As Object
        Return New With {Guid_Cx, .Access_Plugin = "NIXXIS", .Cx_User = "designer@nixxis.test", .Cx_Pwd = Password, .Ws_Addr = Server, .Designation = "Contact center"}
    End Function

    ''' <summary>
    ''' Here the record id travels in KEY_PLUGIN, not KEY_INDEX; PK makes Id the key of Customers on
    ''' cx-nixxis.
    ''' </summary>
    Private Function ReadWrite(ByVal READ As String, ByVal WRITE As String, ByVal KEY_PLUGIN As String) As String
        Return Browser.Post("data_access", "ReadWrite", New With {READ, WRITE, .READLIST = "", .READDATAGRID = "", .KEY_INDEX = "", KEY_PLUGIN,
                            .PK = "{""cx-nixxis"":{""Customers"":""Id""}}", .Guid_Company = "company-1", .LOGOUTAGENT = False, .HISTO = ""}).Single().ToString()
    End Function

    Private Function ReadCustomer(ByVal Id As String) As JObject
        Dim Answer = ReadWrite("{""cx-nixxis"":{""Customers"":{""Name"":""""}}}", "", Id)
        ' The regex takes the JSON between the fixed prefix and the final period of the single
        ' answer.
        Return JObject.Parse(Regex.Match(Answer, "^Cx cx-nixxis - query Customers - answer : (.*)\.$").Groups(1).Value)
    End Function

    <Fact>
    Public Sub Setup_ConnectsAndReadsTheSchematic()
        ' The answers come back in source order: the right password, then the wrong one.
        Dim Answers = Browser.InitExterne(Source("nx-setup", "designer-pass"), Source("nx-badpwd", "wrong"))
        Assert.Matches("<PLUGIN> : NIXXIS</PLUGIN> <NB_TABLES>2</NB_TABLES>.*<STATUS>OK</STATUS>", Answers(0))
        ' A wrong password gives code Nix100.
        Assert.Matches("<ERROR_CODE>Nix100</ERROR_CODE>.*<STATUS>KO</STATUS>", Answers(1))

        ' The schematic is JSON whose AllTables.Table array holds one object per column of every
        ' table.
        Dim Schematic = Browser.Post("setup", "GetDBSchematic", New With {.token = Site.Token(Answers(0))}).ToString()
        Assert.Contains("{""TableDes"":""Customers of the campaign"",""TableName"":""Customers"",""ColumnName"":""City"",""DefaultValue"":"""",""IsNullable"":""YES"",""DataType"":""nvarchar"",""MaxLength"":""40""}", Schematic)
        Assert.Contains(JObject.Parse(Schematic)("AllTables")("Table"), Function(c) c("TableName").ToString() = "Calls" AndAlso c("ColumnName").ToString() = "Outcome")
    End Sub

    <Fact>
    Public Sub SearchQuery_AnswersTheMatchingRows()
        Dim Search = Function(Criteria As String) Browser.Post("data_access", "SearchQuery", New With {.From = "test", .GuidCx = "cx-nixxis", .Table = "Customers",
                                                                .Search = Criteria, .Guid_Company = "company-1"}).ToString()
        ' A MATCH value is a pattern with %, and a criterion with only a Column adds that column
        ' to the answer, which lists the rows and then the names of the columns.
        Assert.Equal("{{""Name"":""Ann Martin"",""City"":""Paris""}],""Table"":[""Name"",""City""}", Search("[{""Column"":""Name"",""MATCH"":""%Martin""},{""Column"":""City""}]"))
        Assert.Equal("{{""Name"":""Duval & Fils""}],""Table"":[""Name""}", Search("[{""Column"":""Name"",""MATCH"":""%& Fils""}]"))
    End Sub

    <Fact>
    Public Sub ReadWrite_ReadsUpdatesAndCreatesRecords()
        Assert.Equal("Bob Durand", ReadCustomer("c-101")("Name").ToString())

        ' The city holds &, % and ? plus a unique suffix, so the read that follows shows these
        ' characters were sent intact.
        Dim City = "Nice & 100% ? " & Guid.NewGuid().ToString("N")
        Assert.Equal("The record for Cx cx-nixxis of table Customers has been updated.", ReadWrite("", "{""cx-nixxis"":{""Customers"":{""City"":""'" & City & "'""}}}", "c-101"))
        Assert.Equal(City, ReadCustomer("c-101")("City").ToString())

        ' The name has an apostrophe inside its single quotes, while City is given without quotes.
        Dim Created = ReadWrite("", "{""cx-nixxis"":{""Customers"":{""Name"":""'Dora O'Neil'"",""City"":""Metz""}}}", "")
        ' A creation is answered as a Nix006 error text that names the new reference; group 1
        ' takes the first non-space token after the dash.
        Dim Reference = Regex.Match(Created, "^An error occured : Nix006\.Trying to update a record on a CX that does not exist - (\S+) - .*Record created with Reference").Groups(1).Value
        Assert.Equal("Dora O'Neil", ReadCustomer(Reference)("Name").ToString())
    End Sub

    <Fact>
    Public Sub ReadWrite_SignsInAgainWhenTheTokenIsRefused()
        ' This first read makes the site hold a token.
        Assert.Equal("Bob Durand", ReadCustomer("c-101")("Name").ToString())
        ' A new sign-in of the agent's account ends the token the site holds.
        Using Client As New WebClient()
            Client.UploadValues(Server & "/Authenticate", New Specialized.NameValueCollection From {{"grant_type", "password"}, {"email", "agent@nixxis.test"}, {"password", "agent-pass"}})
        End Using
        ' The read still answers after its token is refused, so the site signs in again and
        ' repeats the request.
        Assert.Equal("Bob Durand", ReadCustomer("c-101")("Name").ToString())
    End Sub
End Class
