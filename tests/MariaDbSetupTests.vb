''' <summary>setup.asmx on a MySql_Maria data source: the site's MariaDB database.</summary>
Public Class MariaDbSetupTests

    ''' <summary>
    ''' Setup answers are JSON text, so they are parsed again as an array.
    ''' </summary>
    Private Function Json(ByVal Answer As JToken) As JArray
        Return JArray.Parse(Answer.ToString())
    End Function

    <Fact>
    Public Sub InitExterne_ConnectsEachSourceOrGivesItsError()
        ' The answers come back in the order of the three sources: a working MariaDB source, one
        ' with a wrong password, and a SQL Server source.
        Dim Answers = New Site().InitExterne(Site.MariaDB("cx-init"), Site.MariaDB("cx-badpwd", "wrong"),
            New With {.Guid_Cx = "cx-sqlserver", .Access_Plugin = "SQL_Server", .Catalog = "db", .Server = "127.0.0.1", .Cx_User = "sa", .Cx_Pwd = "x", .Designation = "SQL"})

        ' An OK answer counts tables and views and echoes the connection id.
        Assert.Matches("<PLUGIN> : MYSQL_MARIA</PLUGIN> <NB_TABLES>\d+</NB_TABLES><NB_VIEWS>\d+</NB_VIEWS> <GUID> :cx-init.+</GUID> <STATUS>OK</STATUS>", Answers(0))
        ' A wrong password gives code 1009 with the server's "Access denied" text.
        Assert.Matches("<ERROR_CODE>1009</ERROR_CODE> <ERROR_MESSAGE>Error:1009.*Access denied.*<STATUS>KO</STATUS>", Answers(1))
        ' (?s) is needed because this answer spans several lines.
        Assert.Matches("(?s)<PLUGIN> : SQL_Server</PLUGIN> <ERROR_CODE>DBnoCX</ERROR_CODE>.*<STATUS>KO</STATUS>", Answers(2))
    End Sub

    <Fact>
    Public Sub SchemaReads_DescribeATableOfTheTest()
        Dim Browser As New Site()
        ' The token returned by ConnectMariaDB identifies the connection for every setup call that
        ' follows.
        Dim Token = Browser.ConnectMariaDB("cx-schema")
        ' Exec takes the script as lines; the leading SQL comment is one of them, and GO ends each
        ' batch.
        Browser.Exec(Token, "-- a table of the test", "DROP TABLE IF EXISTS schema_people", "GO",
                     "CREATE TABLE schema_people (id INT PRIMARY KEY, name VARCHAR(40))", "GO",
                     "INSERT INTO schema_people VALUES (1, 'Ann'), (2, 'Bob')", "GO")

        ' The schematic has one entry per column, tagged with its table name.
        Dim Schematic = Json(Browser.Post("setup", "GetDBSchematic", New With {.token = Token}))
        Assert.Contains(Schematic, Function(c) c("TABLE_NAME").ToString() = "schema_people" AndAlso c("COLUMN_NAME").ToString() = "name")
        Assert.Contains(Json(Browser.Post("setup", "GetListTable", New With {.token = Token})), Function(t) t("TABLE_NAME").ToString() = "schema_people")
        Dim Columns = Json(Browser.Post("setup", "GetListColumns", New With {.token = Token, .Table_Name = "schema_people"}))
        ' Columns come back in table order, so Columns(1) is name, the VARCHAR(40).
        Assert.Equal({"id", "name"}, Columns.Select(Function(c) c("COLUMN_NAME").ToString()))
        Assert.Equal(40, CInt(Columns(1)("character_maximum_length")))
        Dim Keys = Json(Browser.Post("setup", "GetListPrimaryColumns", New With {.token = Token, .Table_Name = "schema_people"}))
        Assert.Equal("id", Keys.Single()("COLUMN_NAME").ToString())
        ' GetNbRows answers an array whose first element holds nbrows.
        Assert.Equal(2, CInt(Json(Browser.Post("setup", "GetNbRows", New With {.token = Token, .Table_Name = "schema_people"}))(0)("nbrows")))
    End Sub

    <Fact>
    Public Sub AddTable_CreatesEachTypeAndDelTableDropsIt()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-addtable")
        ' A single statement drops all four tables, so no GO is needed.
        Browser.Exec(Token, "DROP TABLE IF EXISTS add_plain, add_temp, add_view, add_matview")
        ' Each entry is "type|name": index 0 of the split is the TableType label and index 1 the
        ' table name.
        For Each Type In {"Table|add_plain", "Table Temp|add_temp", "Vue Materialisée|add_matview"}
            Dim Name = Type.Split("|"c)(1)
            ' AddTable answers empty on success.
            Assert.Equal("", Browser.Post("setup", "AddTable", New With {.token = Token, .TableName = Name, .TableType = Type.Split("|"c)(0)}).ToString())
            Dim Key = Json(Browser.Post("setup", "GetListPrimaryColumns", New With {.token = Token, .Table_Name = Name})).Single()
            ' Each created table gets one primary key column named after it, for example
            ' IDX_add_plain.
            Assert.Equal("IDX_" & Name, Key("COLUMN_NAME").ToString())
        Next
        ' A view is made from a table named tablename, which this database does not hold.
        Assert.Contains("Error:1026", Browser.Post("setup", "AddTable", New With {.token = Token, .TableName = "add_view", .TableType = "Vue"}).ToString())

        ' DelTable also answers empty on success; dropping the same table a second time gives
        ' error 1024.
        Assert.Equal("", Browser.Post("setup", "DelTable", New With {.token = Token, .TableName = "add_plain"}).ToString())
        Assert.DoesNotContain(Json(Browser.Post("setup", "GetListTable", New With {.token = Token})), Function(t) t("TABLE_NAME").ToString() = "add_plain")
        Assert.Contains("Error:1024", Browser.Post("setup", "DelTable", New With {.token = Token, .TableName = "add_plain"}).ToString())
    End Sub

    <Fact>
    Public Sub CreateFullTable_ThenUpdateColumnsAddsDropsAndChanges()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-fulltable")
        ' The table is dropped first so that CreateFullTable starts from nothing.
        Browser.Exec(Token, "DROP TABLE IF EXISTS full_items")
        ' Name;Type;Size;NotNull;-;Primary, each field between @.
        Assert.Equal("", Browser.Post("setup", "CreateFullTable", New With {.token = Token, .NewTableName = "full_items",
            .Fields = "@code;VARCHAR;10;1;;1@label;VARCHAR;40;0;;0@qty;INT;;0;;0@"}).ToString())
        ' The first field, code;VARCHAR;10;1;;1, is a VARCHAR(10) that is not null and primary,
        ' and it is the only one marked primary, so it is the sole key.
        Dim Keys = Json(Browser.Post("setup", "GetListPrimaryColumns", New With {.token = Token, .Table_Name = "full_items"}))
        Assert.Equal("code", Keys.Single()("COLUMN_NAME").ToString())

        ' Three changes in one request: add note as varchar(20) with default none, drop qty, and
        ' turn label into a non-nullable text column.
        Dim Changes = "[{""ColumnAction"":""Add"",""ColumnName"":""note"",""ColumnType"":""character varying"",""ColumnSize"":""20"",""ColumnNullable"":""YES"",""ColumnDefault"":""none""}," &
                      "{""ColumnAction"":""Del"",""ColumnName"":""qty""}," &
                      "{""ColumnAction"":""Mod"",""ColumnName"":""label"",""ColumnType"":""text"",""ColumnSize"":"""",""ColumnNullable"":""NO"",""ColumnDefault"":""""}]"
        ' UpdateColumns answers empty when every change is applied.
        Assert.Equal("", Browser.Post("setup", "UpdateColumns", New With {.token = Token, .TableName = "full_items", .Columns = Changes}).ToString())
        Dim Columns = Json(Browser.Post("setup", "GetListColumns", New With {.token = Token, .Table_Name = "full_items"}))
        ' qty is gone and the added note comes last.
        Assert.Equal({"code", "label", "note"}, Columns.Select(Function(c) c("COLUMN_NAME").ToString()))
        Assert.Equal({"text", "NO"}, {Columns(1)("data_type").ToString(), Columns(1)("is_nullable").ToString()})
        ' "character varying" with size 20 is stored as varchar(20), and the default is reported
        ' in quotes as 'none'.
        Assert.Equal({"varchar", "20", "'none'"}, {Columns(2)("data_type").ToString(), Columns(2)("character_maximum_length").ToString(), Columns(2)("column_default").ToString()})
    End Sub

    <Fact>
    Public Sub CheckExecSqlScript_ChecksWithoutRunningAndRunsWithExec()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-script")
        Browser.Exec(Token, "DROP TABLE IF EXISTS script_log", "GO", "CREATE TABLE script_log (id INT)", "GO")
        ' The script is joined with LF; the first INSERT spans two lines, and a blank line comes
        ' before the second GO block.
        Dim Script = String.Join(vbLf, "-- two inserts", "INSERT INTO script_log", "VALUES (1)", "GO", "", "INSERT INTO script_log VALUES (2)", "GO")

        ' With Exec False the script is only checked: the answer is "{}" and no row is inserted.
        Assert.Equal("{}", Browser.Post("setup", "CheckExecSqlScript", New With {.token = Token, .Script = Script, .Exec = False}).ToString())
        Assert.Equal(0, CInt(Json(Browser.Post("setup", "GetNbRows", New With {.token = Token, .Table_Name = "script_log"}))(0)("nbrows")))
        ' A missing table is already reported at check time, with code 1027.
        Assert.Contains("Error:1027", Browser.Post("setup", "CheckExecSqlScript", New With {.token = Token, .Script = "SELECT * FROM no_such_table", .Exec = False}).ToString())

        ' With Exec True both inserts run, leaving 2 rows.
        Assert.Equal("{}", Browser.Post("setup", "CheckExecSqlScript", New With {.token = Token, .Script = Script, .Exec = True}).ToString())
        Assert.Equal(2, CInt(Json(Browser.Post("setup", "GetNbRows", New With {.token = Token, .Table_Name = "script_log"}))(0)("nbrows")))
    End Sub

    <Fact>
    Public Sub ExecSqlRequest_SelectsAndUpdates()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-request")
        ' Two rows hold Paris, so the UPDATE below must report 2.
        Browser.Exec(Token, "DROP TABLE IF EXISTS request_people", "GO", "CREATE TABLE request_people (id INT, city VARCHAR(20))", "GO",
                     "INSERT INTO request_people VALUES (1, 'AAA'), (2, 'Paris'), (3, 'Paris')", "GO")

        ' The request keeps its line break and indentation; only id 1 has city AAA.
        Dim Found = Json(Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = "SELECT id FROM request_people" & vbLf & "   WHERE city = 'AAA'", .RequestType = "Select", .nolimit = False}))
        Assert.Equal(1, CInt(Found.Single()("id")))
        ' An update answers the text [{nbRows: 2}], which is not strict JSON, so it is compared as
        ' a string rather than parsed.
        Assert.Equal("[{nbRows: 2}]", Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = "UPDATE request_people SET city = 'Lyon' WHERE city = 'Paris'", .RequestType = "Update", .nolimit = True}).ToString())

        ' Without nolimit an answer keeps its first 3000 rows.
        Dim Sequence = "SELECT seq FROM seq_1_to_3500"
        ' seq_1_to_3500 is a table of MariaDB's Sequence engine holding the numbers 1 to 3500,
        ' which is more than the 3000-row limit.
        Assert.Equal(3000, Json(Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = Sequence, .RequestType = "Select", .nolimit = False})).Count)
        Assert.Equal(3500, Json(Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = Sequence, .RequestType = "Select", .nolimit = True})).Count)

        ' An empty request gives MISSING_PARAMETER, and an unknown token gives
        ' INVALID_SESSION_PARAMETER.
        Assert.Contains("MISSING_PARAMETER", Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = "", .RequestType = "Select", .nolimit = True}).ToString())
        Assert.Contains("INVALID_SESSION_PARAMETER", Browser.Post("setup", "ExecSqlRequest", New With {.token = "unknown", .Request = Sequence, .RequestType = "Select", .nolimit = True}).ToString())
    End Sub

    <Fact>
    Public Sub GetFullCSV_CountsThenGivesAPage()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-csv")
        Browser.Exec(Token, "DROP TABLE IF EXISTS csv_rows", "GO", "CREATE TABLE csv_rows (id INT)", "GO", "INSERT INTO csv_rows VALUES (1), (2), (3)", "GO")

        ' With from and size empty, JsonContent holds only the row count, here "3".
        Assert.Equal("3", Browser.Post("setup", "getFullCSV", New With {.token = Token, .Table = "csv_rows", .RequestType = "Select", .from = "", .size = ""})("JsonContent").ToString())
        ' from 1 and size 2 skip the first row and give the next two, ids 2 and 3, so from counts
        ' rows from zero.
        Dim Page = Browser.Post("setup", "getFullCSV", New With {.token = Token, .Table = "csv_rows", .RequestType = "Select", .from = "1", .size = "2"})
        Assert.Equal({2, 3}, JArray.Parse(Page("JsonContent").ToString()).Select(Function(r) CInt(r("id"))))
    End Sub

    <Fact>
    Public Sub InsertData_LoadsACompanyFileThroughTheMatchList()
        Dim Browser As New Site()
        Dim Token = Browser.ConnectMariaDB("cx-insertdata")
        Browser.Exec(Token, "DROP TABLE IF EXISTS loaded_people", "GO", "CREATE TABLE loaded_people (id INT, name VARCHAR(20))", "GO")
        ' InsertData looks for the file in the Download_Rubrique folder named after Guid_Company.
        Dim Folder = Path.Combine(Site.SiteFolder, "Download_Rubrique", "company-insert")
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "people.csv"), "id;name" & vbCrLf & "10;Carl" & vbCrLf & "11;Dora" & vbCrLf)

        ' Match pairs a file column with a table column, each pair ending in @; Header True makes
        ' the first line of the file column names rather than data.
        Dim Load = New With {.token = Token, .TableName = "loaded_people", .Match = "id;id@name;name@", .FileName = "people.csv", .Separator = ";", .Header = True, .Guid_Company = "company-insert"}
        Assert.Equal("", Browser.Post("setup", "InsertData", Load).ToString())
        Dim Rows = Json(Browser.Post("setup", "ExecSqlRequest", New With {.token = Token, .Request = "SELECT id, name FROM loaded_people ORDER BY id", .RequestType = "Select", .nolimit = True}))
        Assert.Equal({"10 Carl", "11 Dora"}, Rows.Select(Function(r) r("id").ToString() & " " & r("name").ToString()))

        ' The members of a VB anonymous type are writable unless marked Key, so the same request
        ' is sent again with a path that climbs out of the company folder, which is refused with
        ' FILE_NOT_EXIST.
        Load.FileName = "../../web.config"
        Assert.Contains("FILE_NOT_EXIST", Browser.Post("setup", "InsertData", Load).ToString())
    End Sub
End Class
