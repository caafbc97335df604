' Stand-in for the SMS provider (path /sms), written from data_access.create_SMS's call: POST /sms/send
' with the form fields username, apikey, from, to, text, checked against the data file's
' "sms_accounts". Each message it accepts is kept, and GET /sms/messages lists them.
Public Module SmsProvider

    Private ReadOnly Accepted As New JArray

    Public Function Answer(ByVal Request As StandInRequest) As StandInAnswer
        Select Case Request.Method & " " & Request.Segments.ElementAtOrDefault(1)
            Case "GET messages"
                Return StandInAnswer.Json(Accepted)
            Case "POST send"
                Dim Form = Request.Form()
                If Not Data("sms_accounts").Any(Function(a) CStr(a("username")) = Form("username") AndAlso CStr(a("apikey")) = Form("apikey")) Then
                    Return StandInAnswer.Status(401, "Unauthorized", "{""error"":""unknown user name or key""}")
                End If
                If String.IsNullOrEmpty(Form("to")) OrElse String.IsNullOrEmpty(Form("text")) Then Return StandInAnswer.Status(400, "Bad Request", "{""error"":""to and text expected""}")
                Dim Message As New JObject(New JProperty("id", Accepted.Count + 1), New JProperty("username", Form("username")),
                                           New JProperty("from", Form("from")), New JProperty("to", Form("to")), New JProperty("text", Form("text")))
                Accepted.Add(Message)
                Return StandInAnswer.Json(New JObject(New JProperty("status", "accepted"), New JProperty("id", Message("id"))))
        End Select
        Return StandInAnswer.Status(404, "Not Found")
    End Function

End Module
