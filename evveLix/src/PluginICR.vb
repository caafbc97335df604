Imports System.Text
Imports System.IO
Imports RestSharp
Imports Newtonsoft.Json.Linq

''' <summary>
''' Client for an HTTP API. InitCX logs in and keeps the bearer token in a CX_ICR_Info, and every
''' other public method takes that object and sends its token as an Authorization header. Failures
''' come back in the returned object's ErrorCode and ErrorMessage instead of being thrown, with
''' JsonContent usually "Error" or empty.
''' </summary>
Public Class PluginICR
	Implements IDisposable

#Region " CX description "
	''' <summary>
	''' Login input for InitCX. Extra_Fields is copied unchanged into the resulting CX_ICR_Info,
	''' where GetDBSchematic appends it to the describe URL.
	''' </summary>
	<Serializable()>
	Public Class CX_DESCRIPTION
		Public ICR_User As String = String.Empty
		Public ICR_Pwd As String = String.Empty
		Public URI As String = String.Empty
		Public Extra_Fields As String = String.Empty

		Public Sub New()
		End Sub

		Public Sub New(Me_ICR_User As String, Me_ICR_Pwd As String, Me_URI As String, Me_Extra_Fields As String)
			Me.ICR_User = Me_ICR_User
			Me.ICR_Pwd = Me_ICR_Pwd
			Me.URI = Me_URI
			Me.Extra_Fields = Me_Extra_Fields
		End Sub
	End Class
	''' <summary>
	''' Connection state built by InitCX and passed back into each request method. URI is the base
	''' that paths such as /db/describe and /data/find are appended to. After a failed login Token
	''' stays empty and ErrorCode is set; the request methods do not check this and would send the
	''' header "Bearer " with nothing after it.
	''' </summary>
	<Serializable()>
	Public Class CX_ICR_Info
		Public Designation As String = String.Empty
		Public Token As String = String.Empty
		Public Plugin As String = "ICR"
		Public URI As String = String.Empty
		''' <summary>
		''' InitCX sets Tables to 1 and Views to 0 after a successful login; neither count is read
		''' from the server.
		''' </summary>
		Public Tables As Integer = 0
		Public Extra_Fields As String = String.Empty
		Public Views As Integer = 0
		Public ErrorCode As String = String.Empty
		Public ErrorMessage As String = String.Empty
		Public Sub New()
		End Sub

		''' <summary>
		''' The parameter order is not the field order: Me_Views comes right after Me_Tables and
		''' Me_Extra_Fields comes last, so positional calls must follow this signature.
		''' </summary>
		Public Sub New(Me_Designation As String, Me_Token As String, Me_Plugin As String, Me_URI As String, Me_Tables As Integer, Me_Views As Integer, Me_ErrorCode As String, Me_ErrorMessage As String, Me_Extra_Fields As String)
			Me.Designation = Me_Designation
			Me.Token = Me_Token
			Me.Plugin = Me_Plugin
			Me.URI = Me_URI
			Me.Tables = Me_Tables
			Me.Views = Me_Views
			Me.ErrorCode = Me_ErrorCode
			Me.ErrorMessage = Me_ErrorMessage
			Me.Extra_Fields = Me_Extra_Fields
		End Sub
	End Class
#End Region
#Region " IDisposable Support "
	''' <summary>
	''' Set by the first Dispose call so that later calls return at once; the class holds nothing
	''' else to release.
	''' </summary>
	Private antiDoubleDisposeFlag As Boolean = False
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Overloads Sub Dispose(disposing As Boolean)
		If antiDoubleDisposeFlag = True Then Exit Sub
		antiDoubleDisposeFlag = True
	End Sub
#End Region

	''' <summary>
	''' Logs in with POST /auth/login and copies the "token" field of the JSON answer into a new
	''' CX_ICR_Info. An empty body or a missing token returns early with "ErrorToken", and any
	''' exception, such as a non-JSON body, returns "ErrorICR"; in both cases Tables, Views and
	''' Extra_Fields keep their defaults.
	''' </summary>
	Public Function InitCX(aCX As PluginICR.CX_DESCRIPTION) As CX_ICR_Info
		Dim CX As New CX_ICR_Info
		CX.URI = aCX.URI
		Dim aICR As IRestResponse
		Try
			Dim aClient As New RestClient(aCX.URI)
			Dim aRequest As New RestRequest("/auth/login", Method.POST)
			' The timeout is in milliseconds. RestSharp's Execute reports transport failures in
			' the response rather than throwing, so a timeout normally ends as ErrorToken with
			' aICR.ErrorMessage in the text.
			aRequest.Timeout = 5000
			aRequest.AddParameter("application/json", "application/json")
			' The request has no body set, so RestSharp sends these POST parameters url-encoded as
			' form fields.
			aRequest.AddParameter("user", aCX.ICR_User)
			aRequest.AddParameter("password", aCX.ICR_Pwd)
			aRequest.AddParameter("org", String.Empty)
			aICR = aClient.Execute(aRequest)
			If aICR.Content <> String.Empty Then
				Dim obj As JObject = JObject.Parse(aICR.Content)
				' SelectToken gives Nothing when "token" is absent, and VB string comparison
				' treats Nothing as equal to String.Empty, so the check below catches it.
				CX.Token = obj.SelectToken("token")
			End If
			If CX.Token = String.Empty Then
				CX.ErrorCode = "ErrorToken"
				CX.ErrorMessage = "ErrorCode : " & CX.ErrorCode & " -->" & aICR.ErrorMessage & " : Unable to InitCX on server : " & aCX.URI
				Return CX
			End If
		Catch ex As Exception
			CX.ErrorCode = "ErrorICR"
			CX.ErrorMessage = "ErrorCode : " & CX.ErrorCode & " --> Unable to InitCX on server : " & aCX.URI & " --> " & ex.Message & ")"
			Return CX
		End Try
		' Reached only with a non-empty token.
		CX.Tables = 1
		CX.Views = 0
		CX.Extra_Fields = aCX.Extra_Fields
		Return CX
	End Function
	''' <summary>
	''' Reads GET {URI}/db/describe and turns its "tables" and "views" entries into tagged text, one
	''' block per entry with NAME, DBTYPE and SIZE lines ended by carriage returns. JsonContent
	''' stays "Error" unless a non-empty 200 body is parsed. A 401 gives "Error401"; any other
	''' failure, including a missing "tables" or "views" field, ends as "ErrorREST".
	''' </summary>
	Public Function GetDBSchematic(CX As PluginICR.CX_ICR_Info) As QueryAnswer
		Dim TCX As New QueryAnswer
		TCX.JsonContent = "Error"
		Try
			Dim c_Table As String = "dbConnection"
			Dim c_Tables As String = "Tables_in_"
			Dim c_View As String = "dbView"
			Dim c_Views As String = "Views_in_"
			Dim CXString_Attachement As String = CX.URI & "/db/describe"
			' Extra_Fields replaces the default query string instead of adding to it, so it has to
			' carry its own leading "?", as in "?withColumns=false".
			If CX.Extra_Fields = String.Empty Then
				CXString_Attachement = CXString_Attachement & "?withColumns=true"
			Else
				CXString_Attachement = CXString_Attachement & CX.Extra_Fields
			End If
			Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CXString_Attachement)
			' The implicit cast throws InvalidCastException when the URI's scheme is not http or
			' https, and the outer Catch reports it as ErrorREST.
			Dim CXREST_Request As System.Net.HttpWebRequest = request
			request.Method = "GET"
			request.Headers.Item("Authorization") = ("Bearer " & CX.Token)
			request.ContentType = "application/json"
			Dim response As System.Net.HttpWebResponse = Nothing
			Try
				' GetResponse throws WebException for 4xx and 5xx statuses. ex.Response is Nothing
				' when no HTTP answer came, such as on a refused connection or a timeout. Only a
				' 401 becomes a result here; everything else is rethrown to the outer Catch.
				response = CXREST_Request.GetResponse
			Catch ex As System.Net.WebException
				Dim r As System.Net.HttpWebResponse = ex.Response
				If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
					TCX.JsonContent = "Error"
					TCX.ErrorCode = "Error401"
					TCX.ErrorMessage = "ErrorCode : " & TCX.ErrorCode & " -->" & r.StatusDescription
					Return TCX
				Else
					Throw
				End If
			End Try
			If response.StatusCode = System.Net.HttpStatusCode.OK Then
				Dim receiveStream As System.IO.Stream = response.GetResponseStream
				Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
				Dim aJson As String = readStream.ReadToEnd
				response.Close()
				If aJson <> String.Empty Then
					TCX.JsonContent = String.Empty
					Dim j As JObject = JObject.Parse(aJson)
					Dim TempInfo As Array
					Dim DBType As String = String.Empty
					Dim Field_Size As String = String.Empty
					Dim Typ As String = String.Empty
					' Each child of "tables" is taken as a JSON property whose ToString looks like
					' "name": "char(20)". Splitting it at ":" leaves the quoted name in
					' TempInfo(0) and the quoted type in TempInfo(1).
					For Each token1 In j("tables").ToList
						TempInfo = token1.ToString.Split(":")
						DBType = String.Empty
						Field_Size = String.Empty
						' Worked case: " "char(20)"" is upper-cased and stripped of quotes and
						' spaces to CHAR(20), which gives DBType STRING and Field_Size 20. REAL
						' gives DOUBLE with an empty size, and Int gives int. VARCHAR(10) has CHAR
						' at index 3, not 0, so it becomes varchar(10) with no size. A bare CHAR
						' without parentheses makes Split("(")(1) throw, which ends as ErrorREST.
						Typ = Replace(Replace(TempInfo(1).ToString.ToUpper, Chr(34), String.Empty), " ", String.Empty)
						If Typ.IndexOf("CHAR") = 0 Then
							DBType = "STRING"
							Field_Size = Typ.Split("(")(1).Replace(")", String.Empty)
						ElseIf Typ.IndexOf("REAL") = 0 Then
							DBType = "DOUBLE"
							Field_Size = String.Empty
						Else
							DBType = Typ.ToLower
						End If
						' One block reads <VIEW:Tables_in_:dbConnection>NAME:name, then
						' DBTYPE:STRING, SIZE:20 and </VIEW>, each followed by Chr(13).
						TCX.JsonContent &= ("<VIEW:" & c_Tables & ":" & c_Table & ">NAME:" & Replace(TempInfo(0).ToString, Chr(34), String.Empty) & Chr(13)) & "DBTYPE:" & DBType & Chr(13) & "SIZE:" & Field_Size & Chr(13) & "</VIEW>" & Chr(13)
					Next
					' An empty table block ending in the literal </VIEW":":"> separates the table
					' entries from the view entries.
					TCX.JsonContent &= ("<VIEW:" & c_Tables & ":" & c_Table & ">") & "</VIEW"":"":"">" & Chr(13)
					' Views go through the same type mapping as tables, so a change to one loop
					' has to be copied to the other.
					For Each token1 In j("views").ToList
						TempInfo = token1.ToString.Split(":")
						DBType = String.Empty
						Field_Size = String.Empty
						Typ = Replace(Replace(TempInfo(1).ToString.ToUpper, Chr(34), String.Empty), " ", String.Empty)
						If Typ.IndexOf("CHAR") = 0 Then
							DBType = "STRING"
							Field_Size = Typ.Split("(")(1).Replace(")", String.Empty)
						ElseIf Typ.IndexOf("REAL") = 0 Then
							DBType = "DOUBLE"
							Field_Size = String.Empty
						Else
							DBType = Typ.ToLower
						End If
						TCX.JsonContent &= ("<VIEW:" & c_Views & ":" & c_View & ">NAME:" & Replace(TempInfo(0).ToString, Chr(34), String.Empty) & Chr(13)) & "DBTYPE:" & DBType & Chr(13) & "SIZE:" & Field_Size & Chr(13) & "</VIEW>" & Chr(13)
					Next
					TCX.JsonContent = DataHelpers.RemoveSuffix(TCX.JsonContent, ",")
					TCX.JsonContent &= ("</TAG"":"":"""","""">")
				Else
					' A 200 answer with an empty body is reported only through JsonContent
					' "Error", with no ErrorCode.
					TCX.JsonContent = "Error"
					Return TCX
				End If
			Else
				' Since GetResponse throws for error statuses, only success codes other than 200,
				' such as 204, reach this branch.
				TCX.JsonContent = "Error"
				TCX.ErrorCode = "ErrorSQL:" & response.StatusCode.ToString
				TCX.ErrorMessage = "ErrorCode : " & TCX.ErrorCode & " -->" & response.StatusDescription
			End If
		Catch ex As Exception
			TCX.ErrorCode = "ErrorREST"
			TCX.ErrorMessage = "ErrorCode : " & TCX.ErrorCode & " -->" & ex.Message
			TCX.JsonContent = "Error"
		End Try
		Return TCX
	End Function
	''' <summary>
	''' Turns Search, a JSON array of objects with F_name and an optional F_value, into extra (a
	''' where list) and extra2 form fields. It POSTs them with the table name to {URI}/data/find and
	''' returns the answer body after fixed fragments are cut out. For
	''' [{"F_name":"city","F_value":"Par%"}] it builds where='city LIKE Par%25, and 'city= before
	''' their trailing commas go to DataHelpers.RemoveSuffix.
	''' </summary>
	Public Function Search_Query(CX As PluginICR.CX_ICR_Info, Table As String, Search As String) As QueryAnswer
		Dim acX As New QueryAnswer
		Dim ContentWhere As String = "where="
		Dim ContentParameter As String = String.Empty
		Try
			' A Search that is not a JSON array throws here and ends as ErrorSearchQuery. An empty
			' array leaves extra as "where=" followed only by the sort fields.
			Dim j As JArray = JArray.Parse(Search)
			Dim filteredPrp As List(Of JToken) = j.Children.ToList
			Dim F_name, F_value As String
			If filteredPrp.Count > 0 Then
				For Each propDes As JToken In filteredPrp
					F_name = String.Empty
					F_value = String.Empty
					For Each obj As JProperty In propDes
						obj.CreateReader()
						If obj.Name.ToString = "F_name" Then
							' JToken converts to String implicitly, so a numeric F_value is sent
							' as its text.
							F_name = obj.Value
						ElseIf obj.Name.ToString = "F_value" Then
							F_value = obj.Value
						End If
					Next
					ContentParameter &= "'" & EscapeFormValue(F_name) & "="
					' A field with no F_value adds only the quoted name to the where list; one
					' with a value adds a LIKE clause.
					If F_value = String.Empty Then
						ContentWhere &= "'" & EscapeFormValue(F_name) & ","
					Else
						ContentWhere &= "'" & EscapeFormValue(F_name) & " LIKE " & EscapeFormValue(F_value) & ","
					End If
				Next
			End If
			ContentWhere = DataHelpers.RemoveSuffix(ContentWhere, ",")
			ContentParameter = DataHelpers.RemoveSuffix(ContentParameter, ",")
			' sort and dir follow an unescaped &, so they reach the server as separate form fields
			' and are not part of extra.
			ContentWhere &= "&sort=absolut_ct&dir=ASC"

			Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CX.URI & "/data/find")
			request.Method = "POST"
			request.Headers.Item("Authorization") = "Bearer " & CX.Token
			CType(request, System.Net.HttpWebRequest).Accept = "text/plain"
			request.ContentType = ("application/json")
			Dim http As System.Net.HttpWebRequest = request
			Dim body As String = "&table=" & Table & "&skip=0&take=0&extra=" & ContentWhere & "&extra2=" & ContentParameter & "&extra3="
			Dim byteData() As Byte = UTF8Encoding.UTF8.GetBytes(body)
			' ContentLength has to be set before GetRequestStream. It is the UTF-8 byte count,
			' which is larger than body.Length when the body holds non-ASCII characters.
			request.ContentLength = byteData.Length
			Dim postStream As Stream = request.GetRequestStream()
			postStream.Write(byteData, 0, byteData.Length)
			postStream.Close()
			Dim response As System.Net.HttpWebResponse = Nothing
			Try
				response = http.GetResponse
			Catch ex As System.Net.WebException
				Dim r As System.Net.HttpWebResponse = ex.Response
				If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
					acX.JsonContent = "Error"
					acX.ErrorCode = "Error401"
					acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & r.StatusDescription
					Return acX
				Else
					Throw
				End If
			End Try
			If response.StatusCode = System.Net.HttpStatusCode.OK Then
				Dim receiveStream As System.IO.Stream = response.GetResponseStream
				Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
				Dim aJson As String = readStream.ReadToEnd
				If aJson <> String.Empty Then
					' These cut fixed fragments out of the answer. The order matters, because the
					' pattern on the third line is a prefix of the second's: a sort/dir closing
					' followed by a comma becomes a comma, and any other one becomes a carriage
					' return. Only exact text without spaces matches, so differently formatted
					' JSON passes through unchanged.
					aJson = Replace(aJson, ",""extra2"":null}", String.Empty)
					aJson = Replace(aJson, ",""sort"":""absolut_ct"",""dir"":""ASC""},", ",")
					aJson = Replace(aJson, ",""sort"":""absolut_ct"",""dir"":""ASC""}", Chr(13))
				End If
				acX.JsonContent = aJson
				readStream.Close()
				receiveStream.Close()
			Else
				acX.JsonContent = "Error"
				' The code ErrorUpdateARecord:<status> is reused here for a search.
				acX.ErrorCode = "ErrorUpdateARecord:" & response.StatusCode.ToString
				acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & response.StatusDescription
			End If
			response.Close()
		Catch ex As Exception
			acX.JsonContent = "Error"
			acX.ErrorCode = "ErrorSearchQuery"
			acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & ex.Message
		End Try
		Return acX
	End Function
	''' <summary>
	''' Reads GET {URI}/data/find?where=PK_value, with PK_value placed in the URL as given. It
	''' rebuilds one JSON text from the answer's "tables", "totalRecords" and "views" fields by
	''' string splicing. A missing field makes ToString throw, which ends as ErrorSelectARecord.
	''' </summary>
	Public Function Select_A_Record(CX As PluginICR.CX_ICR_Info, QUERY_DESCRI As CX_REQUEST) As QueryAnswer
		Dim acX As New QueryAnswer
		Try
			' An empty PK_value returns before any request, with JsonContent left at QueryAnswer's
			' default.
			If QUERY_DESCRI.PK_value = String.Empty Then
				acX.ErrorMessage = "Pas de critère PK_value trouvé ..."
				acX.ErrorCode = "ICR Error 1054"
				Return acX
			End If
			Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CX.URI & "/data/find?where=" & QUERY_DESCRI.PK_value)
			Dim CXREST_Request As System.Net.HttpWebRequest = request
			request.Method = "GET"
			request.Headers.Item("Authorization") = ("Bearer " & CX.Token)
			request.ContentType = "application/json"
			Dim response As System.Net.HttpWebResponse = Nothing
			Try
				response = CXREST_Request.GetResponse
			Catch ex As System.Net.WebException
				Dim r As System.Net.HttpWebResponse = ex.Response
				If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
					acX.JsonContent = "Error"
					acX.ErrorCode = "Error401"
					acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & r.StatusDescription
					Return acX
				Else
					Throw
				End If
			End Try
			If response.StatusCode = System.Net.HttpStatusCode.OK Then
				Dim receiveStream As System.IO.Stream = response.GetResponseStream
				Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
				Dim aJson As String = readStream.ReadToEnd
				If aJson <> String.Empty Then
					Dim jobj As JObject = JObject.Parse(aJson)
					Dim Champs = jobj.SelectToken("tables").ToString
					Dim Valeurs = jobj.SelectToken("views").ToString
					Dim Total_Records = jobj.SelectToken("totalRecords").ToString
					Dim Extension As String
					' Each field must be a JSON object. Dropping the last character of one ("}")
					' and the first of the next ("{") and joining them with "," merges them, so
					' {"a":1} and {"n":5} give {"a":1,"n":5}, ignoring the indentation ToString
					' adds. When "views" is the string Error or empty, only tables and
					' totalRecords are merged.
					If Valeurs = "Error" Or Valeurs = String.Empty Then
						acX.JsonContent = Champs.Substring(0, Champs.Length - 1) & "," & Total_Records.Substring(1)
					Else
						Extension = Champs.Substring(0, Champs.Length - 1) & "," & Total_Records.Substring(1)
						acX.JsonContent = Extension.Substring(0, Extension.Length - 1) & "," & Valeurs.Substring(1)
					End If
				Else
					acX.JsonContent = "Error"
				End If
			Else
				acX.JsonContent = "Error"
				acX.ErrorCode = "ErrorSQL:" & response.StatusCode.ToString
				acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & response.StatusDescription
			End If
			response.Close()
		Catch ex As Exception
			acX.JsonContent = "Error"
			acX.ErrorCode = "ErrorSelectARecord"
			acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & ex.Message
		End Try
		Return acX
	End Function
	''' <summary>
	''' POSTs to {URI}/data/save with a body of the form
	''' &amp;f_Records=[{c_id:...,"col":"value",...}]. An empty PK_value creates a record and
	''' returns the answer's "records" field with ErrorCode "SUCCESS0001". Otherwise PK_value is the
	''' c_id of the record to overwrite, and the raw answer body is returned.
	''' </summary>
	Public Function Update_A_Record(CX As PluginICR.CX_ICR_Info, QUERY_DESCRI As CX_REQUEST) As QueryAnswer
		Dim acX As New QueryAnswer

		If QUERY_DESCRI.PK_value = String.Empty Then
			' This is a new record //////////////////////////////////////////////////////////////////////////////////////////////////////////
			Try
				' Create record first
				' 2022-10-021 15:39:01
				Dim temp_ID As String = Now.Year & Right("0" & Now.Month.ToString, 2) & Right("0" & Now.Day.ToString, 2) & Right("0" & Now.Hour.ToString, 2) & Right("0" & Now.Minute.ToString, 2) & Right("0" & Now.Second.ToString, 2)

				Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CX.URI & "/data/save")
				Dim CXREST_Request As System.Net.HttpWebRequest = request
				request.Method = "POST"
				request.Headers.Item("Authorization") = "Bearer " & CX.Token
				request.ContentType = ("application/json")
				Dim Query As String = String.Empty

				' Only dbConnection and dbView are handled. For any other table Query starts
				' empty, and the body begins directly with the first "col":"value" pair, without
				' the f_Records prefix or a c_id.
				If QUERY_DESCRI.Table = "dbConnection" Then
					' The new record's c_id is temp_ID in single quotes: 14 digits giving the
					' local year, then month, day, hour, minute and second, each padded to two
					' digits by Right("0" & n, 2).
					Query = "&f_Records=[{c_id:'" & temp_ID & "',"
				ElseIf QUERY_DESCRI.Table = "dbView" Then
					' Creating a record in dbView is refused before any request is sent.
					acX.JsonContent = String.Empty
					acX.ErrorCode = "ICR-2212170817"
					acX.ErrorMessage &= "Table is a view "
					Return acX
				End If

				' One pair of enclosing single quotes is removed, so 'abc' becomes abc while 'abc
				' stays as it is. A value that is just ' makes Substring(1, -1) throw, which ends
				' as SYNTAX-7009.
				For Each ACOLUMN As COLUMN_DESCRI In QUERY_DESCRI.DB_Columns
					Dim Value_posted As String = ACOLUMN.ColumnValue.ToString
					Dim Comillaise As String = String.Empty
					If (Value_posted.IndexOf("'") = 0 And Value_posted.LastIndexOf("'") = Value_posted.Length - 1) Then
						Comillaise = Value_posted.Substring(1, Value_posted.Length - 2)
					Else
						Comillaise = Value_posted
					End If
					' These are the same nine single-character replacements as in the update
					' branch and in AddCustomer, so the three lists must be kept alike. The last
					' one turns the double quote Chr(34) into Chr(131), so a value cannot end the
					' "..." it is written into.
					Comillaise = Replace(Comillaise, Chr(224), Chr(133))
					Comillaise = Replace(Comillaise, Chr(232), Chr(138))
					Comillaise = Replace(Comillaise, Chr(249), Chr(151))
					Comillaise = Replace(Comillaise, Chr(228), Chr(132))
					Comillaise = Replace(Comillaise, Chr(235), Chr(137))
					Comillaise = Replace(Comillaise, Chr(239), Chr(139))
					Comillaise = Replace(Comillaise, Chr(246), Chr(148))
					Comillaise = Replace(Comillaise, Chr(252), Chr(129))
					Comillaise = Replace(Comillaise, Chr(34), Chr(131))
					' Columns name=Bob and city=Paris append "name":"Bob","city":"Paris", and the
					' trailing comma is then handed to DataHelpers.RemoveSuffix before "}]" closes
					' the record.
					Query &= Chr(34) & ACOLUMN.ColumnName.ToString & Chr(34) & ":" & Chr(34) & EscapeFormValue(Comillaise) & Chr(34) & ","
				Next
				Query = DataHelpers.RemoveSuffix(Query, ",")
				Query &= "}]"
				Dim byteData() As Byte = UTF8Encoding.UTF8.GetBytes(Query)
				request.ContentLength = byteData.Length
				Dim postStream As Stream = request.GetRequestStream()
				postStream.Write(byteData, 0, byteData.Length)
				postStream.Close()
				' Send request to API
				Dim response As System.Net.HttpWebResponse = Nothing
				Try
					'Send request to API
					response = CXREST_Request.GetResponse
				Catch ex As System.Net.WebException
					Dim r As System.Net.HttpWebResponse = ex.Response
					If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
						acX.JsonContent = "Error"
						acX.ErrorCode = "Error401"
						acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & r.StatusDescription
						Return acX
					Else
						Throw
					End If
				End Try
				If response.StatusCode = System.Net.HttpStatusCode.OK Then
					Dim receiveStream As System.IO.Stream = response.GetResponseStream
					Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
					Dim aJson As String = readStream.ReadToEnd
					Dim obj As JObject = JObject.Parse(aJson)
					' If the answer has no "records" field, ToString on Nothing throws, and the
					' call ends as SYNTAX-7009 even though the server answered 200.
					acX.JsonContent = obj.SelectToken("records").ToString() ' On renvoie l'ID part le retour de l'insertion
					acX.ErrorCode = "SUCCESS0001"
					acX.ErrorMessage &= ""
					readStream.Close()
					receiveStream.Close()
				Else
					acX.JsonContent = "Error"
					acX.ErrorCode = "ErrorUpdateARecord:" & response.StatusCode.ToString
					acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & response.StatusDescription
				End If
				response.Close()
			Catch ex As Exception
				' Every exception in the creation branch, including a rethrown non-401
				' WebException, ends here with an empty JsonContent rather than "Error".
				acX.JsonContent = String.Empty
				acX.ErrorCode = "SYNTAX-7009"
				acX.ErrorMessage = "Error 113 : " & ex.Message

			End Try
		Else
			Try
				' Update record
				Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CX.URI & "/data/save")
				request.Method = "POST"
				request.Headers.Item("Authorization") = "Bearer " & CX.Token
				request.ContentType = ("application/json")
				Dim CXREST_Request As System.Net.HttpWebRequest = request

				Dim Query As String = String.Empty

				If QUERY_DESCRI.Table = "dbConnection" Then
					' PK_value is written without quotes after c_id:, unlike the quoted temp_ID of
					' a new record, and dbView is accepted for updates.
					Query = "&f_Records=[{c_id:" & QUERY_DESCRI.PK_value & ","
				ElseIf QUERY_DESCRI.Table = "dbView" Then
					Query = "&f_Records=[{c_id:" & QUERY_DESCRI.PK_value & ","
				End If

				For Each ACOLUMN As COLUMN_DESCRI In QUERY_DESCRI.DB_Columns
					Dim Value_posted As String = ACOLUMN.ColumnValue.ToString
					Dim Comillaise As String = String.Empty
					If (Value_posted.IndexOf("'") = 0 And Value_posted.LastIndexOf("'") = Value_posted.Length - 1) Then
						Comillaise = Value_posted.Substring(1, Value_posted.Length - 2)
					Else
						Comillaise = Value_posted
					End If
					Comillaise = Replace(Comillaise, Chr(224), Chr(133))
					Comillaise = Replace(Comillaise, Chr(232), Chr(138))
					Comillaise = Replace(Comillaise, Chr(249), Chr(151))
					Comillaise = Replace(Comillaise, Chr(228), Chr(132))
					Comillaise = Replace(Comillaise, Chr(235), Chr(137))
					Comillaise = Replace(Comillaise, Chr(239), Chr(139))
					Comillaise = Replace(Comillaise, Chr(246), Chr(148))
					Comillaise = Replace(Comillaise, Chr(252), Chr(129))
					Comillaise = Replace(Comillaise, Chr(34), Chr(131))
					Query &= Chr(34) & ACOLUMN.ColumnName.ToString & Chr(34) & ":" & Chr(34) & EscapeFormValue(Comillaise) & Chr(34) & ","
				Next
				Query = DataHelpers.RemoveSuffix(Query, ",")
				Query &= "}]"
				Dim byteData() As Byte = UTF8Encoding.UTF8.GetBytes(Query)
				request.ContentLength = byteData.Length
				Dim postStream As Stream = request.GetRequestStream()
				postStream.Write(byteData, 0, byteData.Length)
				postStream.Close()
				Dim response As System.Net.HttpWebResponse = Nothing
				Try
					'Send request to API
					response = CXREST_Request.GetResponse
				Catch ex As System.Net.WebException
					Dim r As System.Net.HttpWebResponse = ex.Response
					If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
						acX.JsonContent = "Error"
						acX.ErrorCode = "Error401"
						acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & r.StatusDescription
						Return acX
					Else
						Throw
					End If
				End Try
				If response.StatusCode = System.Net.HttpStatusCode.OK Then
					Dim receiveStream As System.IO.Stream = response.GetResponseStream
					Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
					Dim aJson As String = readStream.ReadToEnd
					' The whole answer body is returned and no success code is set, unlike
					' creation.
					acX.JsonContent = aJson
					readStream.Close()
					receiveStream.Close()
				Else
					acX.JsonContent = "Error"
					acX.ErrorCode = "ErrorUpdateARecord:" & response.StatusCode.ToString
					acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & response.StatusDescription
				End If
				response.Close()
			Catch ex As Exception
				acX.JsonContent = String.Empty
				acX.ErrorCode = "SYNTAX-7009"
				acX.ErrorMessage = "Error 113 : " & ex.Message
			End Try
		End If
		Return acX
	End Function
	''' <summary>
	''' Creates one record through POST {URI}/data/save, with c_id taken from the clock as in
	''' Update_A_Record, c_lid set to CampaignId, and the two names. It returns the answer's
	''' "records" field. Name and FLname get the same nine replacements as column values, but before
	''' the Try, and CampaignId is written as given, without quotes.
	''' </summary>
	Public Function AddCustomer(CX As PluginICR.CX_ICR_Info, Name As String, FLname As String, CampaignId As String) As QueryAnswer
		Dim acX As New QueryAnswer
		Name = Replace(Name, Chr(224), Chr(133))
		Name = Replace(Name, Chr(232), Chr(138))
		Name = Replace(Name, Chr(249), Chr(151))
		Name = Replace(Name, Chr(228), Chr(132))
		Name = Replace(Name, Chr(235), Chr(137))
		Name = Replace(Name, Chr(239), Chr(139))
		Name = Replace(Name, Chr(246), Chr(148))
		Name = Replace(Name, Chr(252), Chr(129))
		Name = Replace(Name, Chr(34), Chr(131))
		FLname = Replace(FLname, Chr(224), Chr(133))
		FLname = Replace(FLname, Chr(232), Chr(138))
		FLname = Replace(FLname, Chr(249), Chr(151))
		FLname = Replace(FLname, Chr(228), Chr(132))
		FLname = Replace(FLname, Chr(235), Chr(137))
		FLname = Replace(FLname, Chr(239), Chr(139))
		FLname = Replace(FLname, Chr(246), Chr(148))
		FLname = Replace(FLname, Chr(252), Chr(129))
		FLname = Replace(FLname, Chr(34), Chr(131))
		Try
			' Create record first
			' 2022-10-021 15:39:01
			Dim temp_ID As String = Now.Year & Right("0" & Now.Month.ToString, 2) & Right("0" & Now.Day.ToString, 2) & Right("0" & Now.Hour.ToString, 2) & Right("0" & Now.Minute.ToString, 2) & Right("0" & Now.Second.ToString, 2)

			Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(CX.URI & "/data/save")
			Dim CXREST_Request As System.Net.HttpWebRequest = request
			request.Method = "POST"
			request.Headers.Item("Authorization") = "Bearer " & CX.Token
			request.ContentType = ("application/json")
			' With CampaignId 12 and Name O'Neil, the record reads c_lid:12,c_firstname:'O\'Neil',
			' because EscapeFormValue puts a backslash before the quote.
			Dim Query As String = "&f_Records=[{c_id:'" & temp_ID & "',c_lid:" & CampaignId & ",c_firstname:'" & EscapeFormValue(Name) & "',c_lastname:'" & EscapeFormValue(FLname) & "'}]"
			Dim byteData() As Byte = UTF8Encoding.UTF8.GetBytes(Query)
			request.ContentLength = byteData.Length
			Dim postStream As Stream = request.GetRequestStream()
			postStream.Write(byteData, 0, byteData.Length)
			postStream.Close()
			' Send request to API
			Dim response As System.Net.HttpWebResponse = Nothing
			Try
				'Send request to API
				response = CXREST_Request.GetResponse
			Catch ex As System.Net.WebException
				Dim r As System.Net.HttpWebResponse = ex.Response
				If r IsNot Nothing AndAlso r.StatusCode = System.Net.HttpStatusCode.Unauthorized Then
					acX.JsonContent = "Error"
					' A 401 here is reported as "Error401_020", not the "Error401" used by the
					' other methods.
					acX.ErrorCode = "Error401_020"
					acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & r.StatusDescription
					Return acX
				Else
					Throw
				End If
			End Try
			If response.StatusCode = System.Net.HttpStatusCode.OK Then
				Dim receiveStream As System.IO.Stream = response.GetResponseStream
				Dim readStream As System.IO.StreamReader = New System.IO.StreamReader(receiveStream)
				Dim aJson As String = readStream.ReadToEnd
				Dim obj As JObject = JObject.Parse(aJson)
				acX.JsonContent = obj.SelectToken("records").ToString() ' On renvoie l'ID part le retour de l'insertion
				' Success leaves ErrorCode empty, whereas the creation branch of Update_A_Record
				' sets SUCCESS0001.
				acX.ErrorCode = String.Empty
				acX.ErrorMessage = acX.ErrorMessage & ""
				readStream.Close()
				receiveStream.Close()
			Else
				acX.JsonContent = "Error"
				acX.ErrorCode = "ErrorUpdateARecord:" & response.StatusCode.ToString
				acX.ErrorMessage = "ErrorCode : " & acX.ErrorCode & " -->" & response.StatusDescription
			End If
			response.Close()
		Catch ex As Exception
			acX.JsonContent = String.Empty
			acX.ErrorCode = "ErrorICR-025"
			acX.ErrorMessage = "ErrorCode : " & "ICR : Error 025" & " : Error adding customer --> " & ex.Message
		End Try

		Return acX
	End Function

	''' <summary>A value put between quotes in a form field of the server: backslash and quote escaped, and the form's own signs (% &amp; +) encoded.</summary>
	Private Shared Function EscapeFormValue(ByVal Value As String) As String
		' Backslashes are doubled first so the ones added before quotes are not doubled again. %
		' is encoded before & and + so that the %26 and %2B produced afterwards keep their %. For
		' example, a'b&c becomes a\'b%26c. A Nothing value throws NullReferenceException.
		Return Value.Replace("\", "\\").Replace("'", "\'").Replace("%", "%25").Replace("&", "%26").Replace("+", "%2B")
	End Function
End Class
