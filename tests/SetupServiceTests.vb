''' <summary>setup.asmx: the jobs that need no data source of their own.</summary>
Public Class SetupServiceTests

    <Fact>
    Public Sub GetRunningVersion_IsTheAssemblyVersionAndBuildDate()
        Dim Answer As String = New Site().Post("setup", "GetRunningVersion")
        ' The answer must be four dot-separated numbers, a dot, then the BuildDate appSetting from
        ' the site's web.config, with nothing after it.
        Assert.Matches("^\d+\.\d+\.\d+\.\d+\." & Site.Setting("BuildDate") & "$", Answer)
    End Sub

    <Fact>
    Public Sub GetRunningConfig_ListsTheAppSettingsButTheSecrets()
        Dim Answer As String = New Site().Post("setup", "GetRunningConfig")
        ' Each setting is written as its key, a colon, two spaces, its value and a CRLF.
        Assert.Contains("MeltazoRootAdmin:  " & Site.Setting("MeltazoRootAdmin") & vbCrLf, Answer)
        Assert.DoesNotContain(Site.Setting("syncPwd"), Answer)
        ' The syncPwd and BackDB values must not appear anywhere in the answer.
        Assert.DoesNotContain(Site.Setting("BackDB"), Answer)
    End Sub

    <Fact>
    Public Sub GetTARunning_IsEmptyForACompanyWithNoTask()
        Assert.Equal("", New Site().Post("setup", "GetTARunning", New With {.Guid_Company = "no-task-company"}).ToString())
    End Sub

    <Fact>
    Public Sub KeepAlive_AnswersEmpty()
        Assert.Equal("", New Site().Post("setup", "keepAlive").ToString())
    End Sub

    <Fact>
    Public Sub RemoveApplicationKey_ForgetsAToken()
        Dim Browser As New Site()
        ' The token is the text between "<GUID> :" and "</GUID>" in the first InitExterne answer.
        Dim Token As String = Site.Token(Browser.InitExterne(Site.MariaDB("cx-remove"))(0))
        ' A JSON array from GetListTable shows the token works before it is removed.
        Assert.StartsWith("[", Browser.Post("setup", "GetListTable", New With {.token = Token}).ToString())

        Assert.Equal(True, CBool(Browser.Post("setup", "removeApplicationKey", New With {.KEY = Token})))
        ' Once removed, the same token gets INVALID_SESSION_PARAMETER.
        Assert.Contains("INVALID_SESSION_PARAMETER", Browser.Post("setup", "GetListTable", New With {.token = Token}).ToString())
    End Sub
End Class

''' <summary>data_access.asmx: the job that needs no data source.</summary>
Public Class DataAccessServiceTests
    <Fact>
    Public Sub HeartBeat_AnswersTrue()
        Assert.Equal(True, CBool(New Site().Post("data_access", "HeartBeat")))
    End Sub
End Class
