' Stand-in for the configuration server (appSettings MeltazoRootAdmin and MeltazoRootDesigner), written
' from data_access's calls: the description of a company's connections, from the data file's
' "connections" list.
Public Module ConfigServer

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Select Case Request.Segments.ElementAtOrDefault(1)
            Case "GetADBCxByGuidCx"
                Dim Connection = Data("connections").FirstOrDefault(Function(c) CStr(c("guid_company")) = Request.Query("guid_company") AndAlso CStr(c("Guid_Cx")) = Request.Query("guid_cx"))
                If Connection Is Nothing Then Return StandInAnswer.Text(String.Empty)
                Dim Description = CType(Connection.DeepClone(), JObject)
                Description.Remove("guid_company")
                Return StandInAnswer.Json(Description)
        End Select
        Return StandInAnswer.Status(404, "Not Found")
    End Function

End Module
