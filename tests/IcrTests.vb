''' <summary>
''' ICR data sources, on the ICR server stand-in (stubs/HttpStandIns, /icr): setup with the designer's
''' account, data_access on connection cx-icr of company-1.
''' </summary>
Public Class IcrTests
    Private ReadOnly Browser As New Site()

    Private Shared Function Source(ByVal Guid_Cx As String, ByVal Password As String) As Object
        Return New With {Guid_Cx, .Access_Plugin = "ICR", .Cx_User = "designer", .Cx_Pwd = Password, .Ws_Addr = "http://127.0.0.1:9100/icr", .Path_Sentence = "", .Designation = "Customer records"}
    End Function

    ''' <summary>
    ''' PK makes c_id the key of the dbConnection table of cx-icr, and KEY_INDEX gives the c_id
    ''' value of the record to read or write; only one of READ or WRITE is set, so the answer list
    ''' must hold a single answer.
    ''' </summary>
    Private Function ReadWrite(ByVal READ As String, ByVal WRITE As String, ByVal KEY_INDEX As String) As String
        Return Browser.Post("data_access", "ReadWrite", New With {READ, WRITE, .READLIST = "", .READDATAGRID = "", KEY_INDEX, .KEY_PLUGIN = "",
                            .PK = "{""cx-icr"":{""dbConnection"":""c_id""}}", .Guid_Company = "company-1", .LOGOUTAGENT = False, .HISTO = ""}).Single().ToString()
    End Function

    ''' <summary>The record of that c_id, as READ answers it; Nothing when there is none.</summary>
    Private Function Read(ByVal Id As String) As JObject
        ' Asking for c_firstname still gets an answer holding the other fields as well, since
        ' callers go on to read c_lastname from it.
        Dim Answer = ReadWrite("{""cx-icr"":{""dbConnection"":{""c_firstname"":""""}}}", "", Id)
        ' The check is made before parsing because an answer with no record would not match the
        ' pattern below.
        If Answer.Contains("""totalRecords"": 0") Then Return Nothing
        ' (?s) lets the JSON span several lines; group 1 is everything between the fixed prefix
        ' and the final period.
        Return JObject.Parse(Regex.Match(Answer, "(?s)^Cx cx-icr - query dbConnection - answer : (.*)\.$").Groups(1).Value)
    End Function

    <Fact>
    Public Sub Setup_ConnectsAndReadsTheSchematic()
        ' One source has the right password and one the wrong one; the answers come back in the
        ' same order.
        Dim Answers = Browser.InitExterne(Source("icr-setup", "icr-designer-pass"), Source("icr-badpwd", "wrong"))
        Assert.Matches("<PLUGIN> : ICR</PLUGIN> <NB_TABLES>1</NB_TABLES>.*<STATUS>OK</STATUS>", Answers(0))
        Assert.Matches("<ERROR_CODE>ErrorToken</ERROR_CODE>.*<STATUS>KO</STATUS>", Answers(1))

        ' Site.Token takes the session token out of the OK answer; the schematic is text made of
        ' VIEW blocks whose fields are split by vbCr.
        Dim Schematic = Browser.Post("setup", "GetDBSchematic", New With {.token = Site.Token(Answers(0))}).ToString()
        Assert.StartsWith("<VIEW:Tables_in_:dbConnection>NAME:c_id", Schematic)
        Assert.Contains("<VIEW:Tables_in_:dbConnection>NAME:c_firstname" & vbCr & "DBTYPE:STRING" & vbCr & "SIZE:40" & vbCr & "</VIEW>", Schematic)
        ' A DOUBLE column has an empty SIZE.
        Assert.Contains("<VIEW:Tables_in_:dbConnection>NAME:c_score" & vbCr & "DBTYPE:DOUBLE" & vbCr & "SIZE:" & vbCr & "</VIEW>", Schematic)
        Assert.Contains("<VIEW:Views_in_:dbView>NAME:v_fullname" & vbCr & "DBTYPE:STRING" & vbCr & "SIZE:81", Schematic)
    End Sub

    <Fact>
    Public Sub AddCustomerICR_StoresTheCustomerAndGivesItsId()
        ' The random suffix keeps this customer apart from those of earlier runs.
        Dim Name = "Zoe" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim Answer = Browser.Post("data_access", "AddCustomerICR", New With {Name, .FLname = "O'Neil & Fils", .GuidCx = "cx-icr", .Guid_Company = "company-1", .CampaignId = "7"}).ToString()
        ' The answer is a fixed prefix, a JSON array of the saved record and the @ESCRIPTRUN@
        ' marker; the regex takes out the array.
        Dim Saved = JArray.Parse(Regex.Match(Answer, "(?s)^The customer has been added - (.*)@ESCRIPTRUN@$").Groups(1).Value).Single()
        Assert.Equal(Name, Saved("c_firstname").ToString())
        ' The apostrophe and ampersand in the last name reach the stored record unchanged.
        Assert.Equal("O'Neil & Fils", Read(Saved("c_id").ToString())("c_lastname").ToString())

        ' An empty Name is refused with "Wrong parameters".
        Assert.Equal("Wrong parameters", Browser.Post("data_access", "AddCustomerICR", New With {.Name = "", .FLname = "Lenoir", .GuidCx = "cx-icr", .Guid_Company = "company-1", .CampaignId = "7"}).ToString())
    End Sub

    <Fact>
    Public Sub ReadWrite_ReadsUpdatesAndCreatesRecords()
        Assert.Equal("Martin", Read("1001")("c_lastname").ToString())
        Dim First = "D'Anna" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A WRITE value is written between single quotes inside the JSON; the read that follows
        ' shows it stored without them.
        Assert.Equal("The record for Cx cx-icr of table dbConnection has been updated.", ReadWrite("", "{""cx-icr"":{""dbConnection"":{""c_firstname"":""'" & First & "'""}}}", "1001"))
        Assert.Equal(First, Read("1001")("c_firstname").ToString())

        ' A new record takes the time of its creation as c_id.
        Dim Before = Date.Now.AddSeconds(-1)
        ' With an empty KEY_INDEX the write creates a record, and the success comes back dressed
        ' as an error text with code SUCCESS0001.
        Dim Created = ReadWrite("", "{""cx-icr"":{""dbConnection"":{""c_firstname"":""'" & First & "'"",""c_lastname"":""'Blanc'""}}}", "")
        Assert.Equal("An error occured : SUCCESS0001. - .", Created)
        ' Candidate ids cover every second from Before to a little after now; for example, if the
        ' creation took 0.4 s then CInt(1.4) + 2 = 3, giving Before, Before+1 s and Before+2 s in
        ' yyyyMMddHHmmss form.
        Dim Ids = Enumerable.Range(0, CInt((Date.Now - Before).TotalSeconds) + 2).Select(Function(s) Before.AddSeconds(s).ToString("yyyyMMddHHmmss"))
        ' Read gives Nothing for candidate ids with no record, hence the null-conditional
        ' operators before the name checks.
        Assert.Contains(Ids, Function(Id) Read(Id)?("c_lastname")?.ToString() = "Blanc" AndAlso Read(Id)("c_firstname").ToString() = First)
    End Sub
End Class
