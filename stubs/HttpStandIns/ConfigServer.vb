' Stand-in for the configuration server (appSettings MeltazoRootAdmin and MeltazoRootDesigner), written
' from data_access's calls: a company's connections, mail servers and SMS provider, from the data
' file's "connections", "email_servers" and "sms_providers", and the agents' session histories it is
' sent, kept in "histories".
Public Module ConfigServer

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Select Case Request.Segments.ElementAtOrDefault(1)
            Case "GetADBCxByGuidCx"
                Dim Connection = Data("connections").FirstOrDefault(Function(c) CStr(c("guid_company")) = Request.Query("guid_company") AndAlso CStr(c("Guid_Cx")) = Request.Query("guid_cx"))
                If Connection Is Nothing Then Return StandInAnswer.Text(String.Empty)
                Dim Description = CType(Connection.DeepClone(), JObject)
                Description.Remove("guid_company")
                Return StandInAnswer.Json(Description)
            Case "GetConfEmailServerByGuid"
                Return StandInAnswer.Json(If(Data("email_servers")(Request.Query("guid_company")), New JArray()))
            Case "GetSmsProviderInfoByGuid"
                Return StandInAnswer.Json(New JObject(New JProperty("SmsProvider", If(Data("sms_providers")(Request.Query("guid_company")), New JArray()))))
            Case "SaveHistoByGuid"
                Dim Form = Request.Form()
                CType(Data("histories"), JArray).Add(New JObject(From Key In Form.AllKeys Select New JProperty(Key, Form(Key))))
                Return StandInAnswer.Text("OK")
        End Select
        Return StandInAnswer.Status(404, "Not Found")
    End Function

End Module
