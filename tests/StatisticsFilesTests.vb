''' <summary>Statistics files (data_access.saveStatisticsDatas, setup's .rtv files) and setup.GetCheckSumFile.</summary>
Public Class StatisticsFilesTests
    Private ReadOnly Browser As New Site()

    <Fact>
    Public Sub SaveStatisticsDatas_StartsAFileThenAppends()
        Dim Company = "company-stats-save"
        Dim Folder = Path.Combine(Site.SiteFolder, "Download_Rubrique", Company)
        ' Deleting the company folder first makes the first post start a new file, so the header
        ' is written once and a rerun cannot append to an older file.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        For Each Line In {"2026-12-15;3", "2026-12-16;4"}
            Browser.Post("data_access", "saveStatisticsDatas", New With {.guid_company = Company, .guid_script = "script-a", .header = "date;score", .line = Line})
        Next
        ' The file name takes the script and the current year and month (yyyyMM), not the dates
        ' inside the posted lines.
        Dim Saved = Path.Combine(Folder, "script-a_" & Date.Now.ToString("yyyyMM") & ".rtv")
        Assert.Equal({"date;score", "2026-12-15;3", "2026-12-16;4"}, File.ReadAllLines(Saved))
    End Sub

    <Fact>
    Public Sub StatisticsFiles_AreListedReadAndDeletedInTheirFolderOnly()
        Dim Company = "company-stats-files"
        Dim Folder = Path.Combine(Site.SiteFolder, "Download_Rubrique", Company, "Statistics")
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "daily.rtv"), "date;score" & vbLf & "2026-12-15;""3""" & vbLf)
        ' A file without the .rtv extension in the same folder must not be listed.
        File.WriteAllText(Path.Combine(Folder, "notes.txt"), "not listed")

        Dim Listed = JObject.Parse(Browser.Post("setup", "GetFilesStatisticsList", New With {.Guid_Company = Company}).ToString())("result")
        Assert.Equal("daily.rtv", Listed.Single()("Name").ToString())
        ' The count is two, the header and one data line; the trailing line feed adds none.
        Assert.Equal("2", Listed.Single()("lines").ToString())
        ' FileName is given without .rtv; lines come back joined by ", - " with their double
        ' quotes escaped as \".
        Assert.Equal("{ ""Result"" : [ date;score, - 2026-12-15;\""3\"", -  }", Browser.Post("setup", "GetFilesStatistics", New With {.Guid_Company = Company, .FileName = "daily"}).ToString())
        ' A name that climbs out with "..", in FileName or Guid_Company, is answered
        ' FILE_NOT_EXIST.
        Assert.Contains("FILE_NOT_EXIST", Browser.Post("setup", "GetFilesStatistics", New With {.Guid_Company = Company, .FileName = "../../../web"}).ToString())
        Assert.Contains("FILE_NOT_EXIST", Browser.Post("setup", "DeleteFilesStatistics", New With {.Guid_Company = "..", .FileName = "x"}).ToString())

        Assert.Contains("OK", Browser.Post("setup", "DeleteFilesStatistics", New With {.Guid_Company = Company, .FileName = "daily"}).ToString())
        Assert.False(File.Exists(Path.Combine(Folder, "daily.rtv")))
    End Sub

    ''' <summary>
    ''' The request is built by hand because Site.Post sets no headers, and GetCheckSumFile reads
    ''' the Source header.
    ''' </summary>
    Private Function CheckSums(ByVal Source As String) As String
        Dim Request = CType(WebRequest.Create(Site.Root & "setup.asmx/GetCheckSumFile"), HttpWebRequest)
        Request.Method = "POST"
        Request.ContentType = "application/json"
        Request.Headers("Source") = Source
        Using Writer As New StreamWriter(Request.GetRequestStream())
            Writer.Write("{}")
        End Using
        Using Response = Request.GetResponse(), Reader As New StreamReader(Response.GetResponseStream())
            Return JObject.Parse(Reader.ReadToEnd())("d").ToString()
        End Using
    End Function

    <Fact>
    Public Sub GetCheckSumFile_AnswersOnlyAKnownSource()
        ' The Source sent is the second ';'-separated field of the syncPwd appSetting.
        Dim Answer As String = CheckSums(Site.Setting("syncPwd").Split(";"c)(1))
        Dim Robots = File.ReadAllBytes(Path.Combine(Site.SiteFolder, "HTML_TEMPLATE/Init/robots.txt"))
        Dim Md5 = BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(Robots)).Replace("-", "")
        ' Entries are path|hash pairs run together with no separator, so the robots.txt hash
        ' (uppercase hex, dashes removed) runs straight into the next path.
        Assert.Contains("/Init/robots.txt|" & Md5 & "/Init/Timer_Article_Web.aspx|", Answer)
        Assert.Equal(7, Answer.Split("|"c).Length - 1)

        ' Without a Source header, or with only the first four characters of the setting, the
        ' answer is empty.
        Assert.Equal("", Browser.Post("setup", "GetCheckSumFile").ToString())
        Assert.Equal("", CheckSums(Site.Setting("syncPwd").Substring(0, 4)))
    End Sub
End Class
