Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

''' <summary>
''' Wraps a REST back end. InitCX logs in and returns a CX_NIXXIS_Info holding the base URI and
''' bearer token. Every other public function takes that object first and sends the token in an
''' Authorization header, along with a Model header set to Sqlserver. Failures are reported through
''' ErrorCode and ErrorMessage on the returned object, not thrown to the caller.
''' </summary>
Public Class PluginNIXXIS

    Implements IDisposable

    ''' <summary>
    ''' Only Dispose(Boolean) reads this flag, to return early on a second call. The other functions
    ''' do not check it.
    ''' </summary>
    Private disposed As Boolean = False

#Region "Class Variables"
    <Serializable>
    Public Class CX_NIXXIS_Info
        Public Designation As String = String.Empty
        Public Token As String = String.Empty
        ''' <summary>
        ''' Default value only; the full constructor overwrites it with whatever the caller passes.
        ''' </summary>
        Public Plugin As String = "NIXXIS"
        Public URI As String = String.Empty
        Public Tables As Integer = 0
        Public Views As Integer = 0
        Public ErrorCode As String = String.Empty
        Public ErrorMessage As String = String.Empty
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies each argument into the field of the same position, with no checks on any of them.
        ''' </summary>
        Public Sub New(Me_Designation As String,
                       Me_Token As String,
                       Me_Plugin As String,
                       Me_URI As String,
                       Me_Tables As Integer,
                       Me_Views As Integer,
                       Me_ErrorCode As String,
                       Me_ErrorMessage As String)
            Designation = Me_Designation
            Token = Me_Token
            Plugin = Me_Plugin
            URI = Me_URI
            Tables = Me_Tables
            Views = Me_Views
            ErrorCode = Me_ErrorCode
            ErrorMessage = Me_ErrorMessage

        End Sub

    End Class

    <Serializable>
    Public Class CX_DESCRIPTION
        Public Nixxis_User As String = String.Empty
        Public Nixxis_Pwd As String = String.Empty
        Public URI As String = String.Empty
        Public Sub New()
        End Sub

        Sub New(Me_Nixxis_User As String, Me_Nixxis_Pwd As String, Me_URI As String)
            Nixxis_User = Me_Nixxis_User
            Nixxis_Pwd = Me_Nixxis_Pwd
            URI = Me_URI
        End Sub
    End Class
#End Region

#Region "Dispose Variables"

    ''' <summary>
    ''' This is the public method that is called by
    ''' the programmer to free the resource.
    ''' This should be called once you are done with everything
    ''' that requires the resource.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(Boolean) ignores its argument and only sets disposed, so calling Dispose more
        ' than once has no further effect.
        Dispose(True)
        ''As we are providing the explicit 
        ''option for the User to free the resource.
        ''So Let us call SuppressFinalize to suppress 
        ''the call to the Finalize method. 
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' This method will be used internally
    ''' This is protected method that will be used
    ''' for freeing the resources explicitly as per the 
    ''' request received from the User.
    ''' </summary>
    ''' <param name="disposing"></param>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ''Let us check if the object is already disposed. 
        If Me.disposed Then Return

        ''Now this object is disposed. 

        Me.disposed = True
    End Sub
#End Region


    ''' <summary>
    ''' PluginNIXXIS Contructor
    ''' </summary>
    Sub New()

    End Sub

#Region "Connection Methodes - Login and create catalog"

    ''' <summary>
    ''' Logs in, then checks the token by counting the tables it can see. The first phase returns
    ''' early on any failure, so the second phase only runs once a token is in hand.
    ''' </summary>
    Public Function InitCX(aCX As CX_DESCRIPTION) As CX_NIXXIS_Info

        Dim Answer As New CX_NIXXIS_Info

        ' The URI is copied before anything can fail, so every returned answer, including failed
        ' ones, carries the address that was tried.
        Answer.URI = aCX.URI

        Try

            Dim client = New RestClient(aCX.URI)

            Dim request = New RestRequest("/Authenticate", Method.POST)

            ' The timeout is in milliseconds. An unreachable back end therefore ends this phase
            ' after about five seconds.
            request.Timeout = 5000

            request.AddParameter("grant_type", "password")
            request.AddParameter("email", aCX.Nixxis_User)

            request.AddParameter("password", aCX.Nixxis_Pwd)

            ' RestSharp's Execute reports transport and HTTP errors in the response instead of
            ' throwing. That is why the code checks Content and reads Reponse.ErrorMessage rather
            ' than relying on the Catch.
            Dim Reponse As IRestResponse = client.Execute(request)

            ' If the content is non-empty but not JSON, JObject.Parse throws, and the Catch below
            ' turns that into Nix90.
            If Not Reponse.Content = String.Empty Then

                Dim de As JObject = JObject.Parse(Reponse.Content)
                ' SelectToken returns Nothing when access_token is absent, so Token becomes
                ' Nothing. VB's = treats Nothing as equal to String.Empty, so the next check
                ' catches both an empty body and a body without a token.
                Answer.Token = CStr(de.SelectToken("access_token"))

            End If

            If Answer.Token = String.Empty Then
                Answer.ErrorCode = "Nix100"
                Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & Reponse.ErrorMessage & " / URI:" & aCX.URI
                Return Answer
            End If

        Catch ex As Exception
            Answer.ErrorCode = "Nix90"
            Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - NIXXIS BackEnd has probably switch off or BadURI in IHM?  / URI:" & aCX.URI & " / Exception:" & ex.Message & " / Try again ..."
            Return Answer
        End Try


        ' Second phase. If it fails, Answer still holds the token but ErrorCode becomes Nix155, so
        ' callers must test ErrorCode and not just Token.
        Try

            Dim request As Net.WebRequest

            'Get AllTABLES
            request = Net.WebRequest.Create(aCX.URI & "/AllTables")
            request.Method = "GET"

            request.Headers.Item("Authorization") = "Bearer " & Answer.Token
            request.Headers.Item("Model") = "Sqlserver"

            request.ContentType = "application/x-www-form-urlencoded"
            ' GetResponse raises a WebException for 4xx and 5xx statuses, for instance a rejected
            ' token, which sends those cases to the Catch below.
            Dim WR As WebResponse = request.GetResponse()

            Dim WS As Stream = WR.GetResponseStream()

            Dim reader As New StreamReader(WS)

            Dim Output As String = reader.ReadToEnd
            WR.Close()
            ' The body must be a JSON array. Tables is its element count, so a body holding three
            ' objects gives 3.
            Dim JS As JArray = JArray.Parse(Output)

            Answer.Tables = JS.Count

            Answer.Views = 0


        Catch ex As Exception
            Answer.ErrorCode = "Nix155"
            Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & ex.Message

        End Try

        Return Answer

    End Function
#End Region

#Region "Get DB Schematic"
    ''' <summary>
    ''' Builds a flat JSON list of every column of every table. It makes one GET to /AllTables, then
    ''' one GET to /TableColumns/{name} for each table. The result has the shape
    ''' {"AllTables":{"Table":[...]}} with one object per column, and each object repeats its
    ''' table's name and description.
    ''' </summary>
    Public Function GetDBSchematic(CX As CX_NIXXIS_Info) As QueryAnswer

        Dim Answer As New QueryAnswer

        Try

            Dim request As Net.WebRequest

            'Get AllTABLES
            request = Net.WebRequest.Create(CX.URI & "/AllTables")
            request.Method = "GET"

            request.Headers.Item("Authorization") = "Bearer " & CX.Token
            request.Headers.Item("Model") = "Sqlserver"

            request.ContentType = "application/x-www-form-urlencoded"
            Dim WR As WebResponse = request.GetResponse()

            Dim WS As Stream = WR.GetResponseStream()

            Dim reader As New StreamReader(WS)

            Dim Output As String = reader.ReadToEnd
            WR.Close()

            ' An empty table list body returns {} with ErrorCode left empty, unlike the outer
            ' Catch, which also returns {} but sets Nix100.
            If Not Output = String.Empty Then
                Dim TableList As List(Of TableDescription)
                Dim TableListJson As JavaScriptSerializer

                TableListJson = New JavaScriptSerializer()
                ' From each deserialised entry only TABLE_NAME and TABLE_DESCRIPTION are read
                ' later.
                TableList = TableListJson.Deserialize(Of List(Of TableDescription))(Output)
                ' Opens the envelope; the matching ]}} is appended after the loop.
                Answer.JsonContent = "{""AllTables"":{""Table"":["
                For Each Item In TableList

                    Dim ColumnList As List(Of ColumnDescription)
                    Dim ColumnJson As JavaScriptSerializer
                    ' This Try limits a failure to one table. Its columns are skipped, ErrorCode
                    ' becomes Nix100 naming the table, and the loop carries on. A later failure
                    ' overwrites the message, so only the last one survives.
                    Try


                        'Get AllTABLES columns
                        request = Net.WebRequest.Create(CX.URI & "/TableColumns/" & Item.TABLE_NAME)
                        request.Method = "GET"

                        request.Headers.Item("Authorization") = "Bearer " & CX.Token
                        request.Headers.Item("Model") = "Sqlserver"

                        request.ContentType = "application/x-www-form-urlencoded"
                        WR = request.GetResponse()

                        WS = WR.GetResponseStream()

                        reader = New StreamReader(WS)

                        ' Output and reader are reused from the table list call. That text has
                        ' already been deserialised, so overwriting it is harmless.
                        Output = reader.ReadToEnd
                        WR.Close()

                        If Not Output = String.Empty Then


                            ColumnJson = New JavaScriptSerializer()
                            ColumnList = ColumnJson.Deserialize(Of List(Of ColumnDescription))(Output)

                            For Each Column In ColumnList


                                ' Each value is concatenated into the JSON text inside double
                                ' quotes. Every field, IsNullable and MaxLength included,
                                ' therefore comes out as a JSON string, for example
                                ' "TableName":"Orders","ColumnName":"Id".
                                Answer.JsonContent &= "{""TableDes"":""" & Item.TABLE_DESCRIPTION & """,""TableName"":""" & Item.TABLE_NAME & """,""ColumnName"":""" & Column.ColumnName & """,""DefaultValue"":""" & Column.DefaultValue & """,""IsNullable"":""" & Column.IsNullable & """,""DataType"":""" & Column.DataType & """,""MaxLength"":""" & Column.MaxLength & """},"

                            Next
                        End If

                    Catch ex As Exception

                        Answer.ErrorCode = "Nix100"
                        Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - Table '" & Item.TABLE_DESCRIPTION & "' Empty or don't exit '" & ex.Message & "'"

                    End Try


                Next


                ' Every object is written with a trailing comma. The comma after the last object
                ' goes to RemoveSuffix before the closing brackets are added.
                Answer.JsonContent = DataHelpers.RemoveSuffix(Answer.JsonContent, ",")
                Answer.JsonContent &= "]}}"

            Else
                Answer.JsonContent = "{}"
                Return Answer
            End If


        Catch ex As Exception
            ' A failure of the table list call or its deserialisation discards any partial output
            ' and replaces it with {}.
            Answer.ErrorCode = "Nix100"
            Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & ex.Message
            Answer.JsonContent = "{}"
        End Try

        Return Answer

    End Function
#End Region

#Region "TOOLS"

    ''' <summary>
    ''' Search is a JSON array of objects with Column and MATCH keys. The method builds two strings:
    ''' inputfields, which starts with SELECT and holds one condition per entry, and outputfields,
    ''' which lists the columns. It posts both with tableName as form data to /AllTables and then
    ''' reshapes the JSON reply.
    ''' </summary>
    Public Function Search_Query(CX As CX_NIXXIS_Info, Table As String, Search As String) As QueryAnswer

        Dim Answer As New QueryAnswer

        Try
            Dim sql As String = "SELECT"

            Dim outputfields As String = String.Empty

            ' Input that is not a JSON array makes Parse throw, which ends in Nix155.
            Dim c = JArray.Parse(Search)


            ' An empty array skips the loop, leaving inputfields as just SELECT and outputfields
            ' empty.
            Dim jos As List(Of Newtonsoft.Json.Linq.JToken) = c.Children().ToList
            If jos.Count > 0 Then

                For Each Item In jos

                    Dim _Column As String = String.Empty
                    Dim _Value As String = String.Empty

                    For Each Data As JToken In Item

                        Dim property_field = DirectCast(Data, JProperty)
                        Dim objectValue = property_field.CreateReader

                        ' Any key other than Column and MATCH is ignored. If an object has no
                        ' Column key, the condition is still added with an empty name.
                        If property_field.Name = "Column" Then

                            _Column = CStr(property_field.Value)

                        ElseIf property_field.Name = "MATCH" Then

                            _Value = CStr(property_field.Value)

                        End If

                    Next



                    ' Every entry adds its column to outputfields, whether or not it has a MATCH.
                    outputfields &= "'" & _Column & "]"","
                    ' For example, {"Column":"City"} adds an is Not null condition on City, while
                    ' {"Column":"City","MATCH":"Par%"} adds a Like condition with Par% in double
                    ' quotes. Conditions are separated by commas.
                    If _Value = String.Empty Then
                        sql &= "'" & _Column & "]"" is Not null,"
                    Else
                        sql &= "'" & _Column & "]"" Like """ & _Value & ""","
                    End If

                Next
            End If

            sql = DataHelpers.RemoveSuffix(sql, ",")
            outputfields = DataHelpers.RemoveSuffix(outputfields, ",")

            sql &= " "

            Dim request As Net.HttpWebRequest

            request = Net.WebRequest.Create(CX.URI & "/AllTables")

            request.Method = "POST"

            request.Headers.Item("Authorization") = "Bearer " & CX.Token
            request.Headers.Item("Model") = "Sqlserver"


            request.ContentType = "application/x-www-form-urlencoded"

            ' EscapeDataString encodes each part, so an & or = inside the table name or a
            ' condition cannot split the form fields.
            Dim strPost As String = "tableName=" & Uri.EscapeDataString(Table) & "&inputfields=" & Uri.EscapeDataString(sql) & "&outputfields=" & Uri.EscapeDataString(outputfields) & " "


            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(strPost)

            ' ContentLength has to be set before GetRequestStream and must equal the bytes
            ' written. It is taken from the UTF-8 byte array rather than the string length, so
            ' non-ASCII text still matches.
            request.ContentLength = buffer.Length

            Dim PostData As Stream = request.GetRequestStream()

            PostData.Write(buffer, 0, buffer.Length)

            PostData.Close()

            Dim WR As HttpWebResponse = Nothing
            ' A 401 becomes Nix170, which keeps a rejected token separate from other failures. Any
            ' other WebException, including one with no response such as a timeout, is rethrown to
            ' the outer Catch as Nix155.
            Try
                WR = request.GetResponse()
            Catch ex As WebException
                Dim httpResponse = CType(ex.Response, HttpWebResponse)
                If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Answer.JsonContent = "{}"
                    Answer.ErrorCode = "Nix170"
                    Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & httpResponse.StatusDescription
                    Return Answer
                Else
                    Throw
                End If
            End Try

            ' GetResponse already raises 4xx and 5xx statuses as exceptions. This Else therefore
            ' only sees statuses that return normally but are not 200, such as 204.
            If WR.StatusCode = Net.HttpStatusCode.OK Then
                Dim WS As Stream = WR.GetResponseStream()
                ' get response stream (should have gotten a JSON response here - but could be anything, 
                ' it's server dependent)
                Dim reader As New StreamReader(WS)
                Dim Output As String = reader.ReadToEnd
                If Not Output = String.Empty Then

                    ' The reply is reshaped by plain text replacement. It drops "rows": [ (with
                    ' that exact spacing), renames the key after }] from columns to Table, and
                    ' turns every ]} into }.
                    Output = Replace(Output, """rows"": [", String.Empty)
                    Output = Replace(Output, "}],""columns"":", "}],""Table"":")
                    Output = Replace(Output, "]}", "}")
                End If
                Answer.JsonContent = Output

                reader.Close()
                WS.Close()
            Else
                Answer.JsonContent = "{}"

                Answer.ErrorCode = "Nix145 - " & WR.StatusCode.ToString
                Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & WR.StatusDescription

            End If
            WR.Close()

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "Nix155"
            Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & ex.Message

        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' Load a Record by selecting a Table with the PkValue.
    ''' </summary>
    ''' <param name="QUERY_DESCRI">The Table and the PkValue of the record.</param>
    ''' <returns>JsonContent or Error message</returns>
    Public Function Select_A_Record(CX As CX_NIXXIS_Info, QUERY_DESCRI As CX_REQUEST) As QueryAnswer

        Dim Answer As New QueryAnswer

        Try

            ' An empty or Nothing PK_value returns before any request is made, with no JsonContent
            ' set.
            If QUERY_DESCRI.PK_value = String.Empty Then

                Answer.ErrorMessage = "Bad parameters Id is empty "

                Answer.ErrorCode = "Nix163"


                Return Answer

            End If


            Dim WR As HttpWebResponse
            Dim request As WebRequest

            ' GET /Table/{Table}/{PK}; both path segments are appended as given.
            request = Net.WebRequest.Create(CX.URI & "/Table/" & QUERY_DESCRI.Table & "/" & QUERY_DESCRI.PK_value)
            ' The same request object is viewed as HttpWebRequest so that its response can be cast
            ' to HttpWebResponse and its StatusCode read.
            Dim httpRequest = CType(request, HttpWebRequest)
            request.Method = "GET"

            request.Headers.Item("Authorization") = "Bearer " & CX.Token
            request.Headers.Item("Model") = "Sqlserver"

            request.ContentType = "application/x-www-form-urlencoded"
            WR = Nothing
            Try
                WR = CType(httpRequest.GetResponse(), HttpWebResponse)
            Catch ex As WebException
                Dim httpResponse = CType(ex.Response, HttpWebResponse)
                If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    Answer.JsonContent = "{}"
                    Answer.ErrorCode = "Nix170"
                    Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & httpResponse.StatusDescription
                    Return Answer
                Else
                    Throw
                End If

            End Try

            If WR.StatusCode = Net.HttpStatusCode.OK Then
                Dim WS As Stream = WR.GetResponseStream()
                ' get response stream (should have gotten a JSON response here - but could be anything, 
                ' it's server dependent)
                Dim reader As New StreamReader(WS)
                Dim Output As String = reader.ReadToEnd
                ' Unlike Search_Query, the body is returned unchanged.
                Answer.JsonContent = Output

            Else
                Answer.JsonContent = "{}"

                Answer.ErrorCode = "Nix164 - " & WR.StatusCode.ToString
                Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & WR.StatusDescription
            End If

            WR.Close()


        Catch ex As Exception

            Answer.JsonContent = "{}"

            Answer.ErrorCode = "Nix165"
            Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & ex.Message
        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' An empty PK_value inserts a record by POST to /Table/{Table} and expects 201. Otherwise the
    ''' record is updated by PUT to /Table/{Table}/{PK} and 200 is expected. Both branches send the
    ''' same hand-built body, made of SELECT followed by [column]='value' pairs separated by commas.
    ''' </summary>
    Public Function Update_A_Record(CX As CX_NIXXIS_Info, QUERY_DESCRI As CX_REQUEST) As QueryAnswer

        Dim Answer As New QueryAnswer

        If QUERY_DESCRI.PK_value = String.Empty Then


            Try

                ' The message and code are set before the request. The success and failure paths
                ' below append to the message with &=, so the final message always begins with
                ' this text.
                Answer.ErrorMessage = "No PkValue setup. Create New Records situation ?"

                Answer.ErrorCode = "Nix169"
                Dim request As Net.WebRequest

                request = Net.WebRequest.Create(CX.URI & "/Table/" & QUERY_DESCRI.Table)

                request.Method = "POST"

                request.Headers.Item("Authorization") = "Bearer " & CX.Token
                request.Headers.Item("Model") = "Sqlserver"

                request.ContentType = "application/x-www-form-urlencoded"
                Dim httpRequest = CType(request, HttpWebRequest)
                ' Manually Building the String 

                Dim strPost As String = "SELECT"

                ' For example, Name set to O'Neil and City set to 'Paris' produce the body
                ' SELECT[Name]='O''Neil',[City]='Paris' followed by a space.
                For Each Column In QUERY_DESCRI.DB_Columns

                    ' A ColumnValue of Nothing makes ToString throw, which ends in the Catch.
                    Dim myValue As String = Column.ColumnValue.ToString

                    Dim _ColumnValue As String = String.Empty
                    ' Strips one pair of enclosing single quotes, so 'Paris' becomes Paris and is
                    ' not quoted twice. A lone ' passes both tests with length 1, so Substring(1,
                    ' -1) throws into the Catch. An empty string gives IndexOf -1 and is kept as
                    ' is.
                    If myValue.IndexOf("'") = 0 And myValue.LastIndexOf("'") = myValue.Length - 1 Then
                        _ColumnValue = myValue.Substring(1, myValue.Length - 2)
                    Else
                        _ColumnValue = myValue
                    End If

                    ' The three markers are first turned back into their characters. Then %, ? and
                    ' & are each replaced by a marker, in that order.
                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD1;", "%")
                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD2;", "?")
                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD3;", "&")

                    _ColumnValue = Replace(_ColumnValue, "%", "&ECHARENCOD1;")
                    _ColumnValue = Replace(_ColumnValue, "?", "&ECHARENCOD2;")
                    _ColumnValue = Replace(_ColumnValue, "&", "&ECHARENCOD3;")

                    _ColumnValue = Replace(_ColumnValue, "AND", "ADDAND")
                    ' Doubling single quotes keeps the value inside its '...' literal, so O'Neil
                    ' becomes O''Neil. The AND to ADDAND swap around this line returns the text to
                    ' its prior form.
                    _ColumnValue = Replace(_ColumnValue, "'", "''")
                    _ColumnValue = Replace(_ColumnValue, "ADDAND", "AND")

                    strPost &= "[" & Column.ColumnName.ToString & "]='" & _ColumnValue & "',"

                Next

                strPost = DataHelpers.RemoveSuffix(strPost, ",")

                strPost &= " "

                Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(strPost)

                request.ContentLength = buffer.Length

                Dim PostData As Stream = request.GetRequestStream()

                PostData.Write(buffer, 0, buffer.Length)

                PostData.Close()
                Dim WR As HttpWebResponse = Nothing
                Try
                    WR = CType(httpRequest.GetResponse(), HttpWebResponse)
                Catch ex As WebException
                    Dim httpResponse = CType(ex.Response, HttpWebResponse)
                    If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                        Answer.JsonContent = "{}"
                        Answer.ErrorCode = "Nix170"
                        Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & httpResponse.StatusDescription
                        Return Answer
                    Else
                        Throw
                    End If
                End Try


                ' Only 201 Created counts as success here. Any other non-error status falls to the
                ' Else as Nix169 followed by the status.
                If WR.StatusCode = Net.HttpStatusCode.Created Then
                    Dim WS As Stream = WR.GetResponseStream()
                    ' get response stream (should have gotten a JSON response here - but could be anything, 
                    ' it's server dependent)
                    Dim reader As New StreamReader(WS)
                    Dim Output As String = reader.ReadToEnd
                    Answer.JsonContent = Output

                    reader.Close()
                    WS.Close()
                    Dim myGUID As String = String.Empty

                    ' The new key is the last segment of the Location header. For
                    ' .../Table/Orders/42, LastIndexOf gives the 0-based index of the last slash,
                    ' and Mid is 1-based, hence the +2 to start just after it, giving 42. This
                    ' replaces the body read above. A missing header throws into the Catch, and a
                    ' Location with no slash after position 0 gives Nix169.
                    If WR.Headers.Item("location").LastIndexOf("/") > 0 Then
                        myGUID = Mid(WR.Headers.Item("location"), WR.Headers.Item("location").LastIndexOf("/") + 2)
                        Answer.JsonContent = myGUID
                        Answer.ErrorCode = "Nix006"
                        Answer.ErrorMessage &= " - Record created with Reference "
                    Else
                        Answer.ErrorCode = "Nix169"
                        Answer.ErrorMessage &= " - Problem while creating Record "
                    End If

                Else
                    Answer.JsonContent = String.Empty
                    Answer.ErrorCode = "Nix169 - " & WR.StatusCode.ToString
                    Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & WR.StatusDescription

                End If
                WR.Close()

            Catch ex As Exception

                ' Because the message is appended here, the text reads "No PkValue setup..."
                ' followed by the exception.
                Answer.JsonContent = String.Empty

                Answer.ErrorCode = "Nix169"
                Answer.ErrorMessage &= " - Problem while creating Record / " & ex.Message

            End Try

        Else

            ' Update branch. The body is built exactly as in the create branch, but it is sent
            ' with PUT to the record's own URL.
            Try

                Dim request As Net.WebRequest

                request = Net.WebRequest.Create(CX.URI & "/Table/" & QUERY_DESCRI.Table & "/" & QUERY_DESCRI.PK_value)

                request.Method = "PUT"

                request.Headers.Item("Authorization") = "Bearer " & CX.Token
                request.Headers.Item("Model") = "Sqlserver"


                request.ContentType = "application/x-www-form-urlencoded"
                Dim httpRequest = CType(request, HttpWebRequest)

                ' Manually Building the String 

                Dim strPost As String = "SELECT"

                For Each Column In QUERY_DESCRI.DB_Columns

                    Dim myValue As String = Column.ColumnValue.ToString

                    Dim _ColumnValue As String = String.Empty
                    If myValue.IndexOf("'") = 0 And myValue.LastIndexOf("'") = myValue.Length - 1 Then
                        _ColumnValue = myValue.Substring(1, myValue.Length - 2)
                    Else
                        _ColumnValue = myValue
                    End If

                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD1;", "%")
                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD2;", "?")
                    _ColumnValue = Replace(_ColumnValue, "&ECHARENCOD3;", "&")

                    _ColumnValue = Replace(_ColumnValue, "%", "&ECHARENCOD1;")
                    _ColumnValue = Replace(_ColumnValue, "?", "&ECHARENCOD2;")
                    _ColumnValue = Replace(_ColumnValue, "&", "&ECHARENCOD3;")

                    _ColumnValue = Replace(_ColumnValue, "AND", "ADDAND")
                    _ColumnValue = Replace(_ColumnValue, "'", "''")
                    _ColumnValue = Replace(_ColumnValue, "ADDAND", "AND")

                    strPost &= "[" & Column.ColumnName.ToString & "]='" & _ColumnValue & "',"

                Next

                strPost = DataHelpers.RemoveSuffix(strPost, ",")

                strPost &= " "

                Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(strPost)

                request.ContentLength = buffer.Length

                Dim PostData As Stream = request.GetRequestStream()

                PostData.Write(buffer, 0, buffer.Length)

                PostData.Close()
                Dim WR As HttpWebResponse = Nothing
                Try
                    WR = CType(httpRequest.GetResponse(), HttpWebResponse)
                Catch ex As WebException
                    Dim httpResponse = CType(ex.Response, HttpWebResponse)
                    If httpResponse IsNot Nothing AndAlso httpResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                        Answer.JsonContent = "{}"
                        Answer.ErrorCode = "Nix170"
                        Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & httpResponse.StatusDescription
                        Return Answer
                    Else
                        Throw
                    End If
                End Try

                ' Expects 200 OK; any other status that returns normally becomes Nix145.
                If WR.StatusCode = Net.HttpStatusCode.OK Then
                    Dim WS As Stream = WR.GetResponseStream()
                    ' get response stream (should have gotten a JSON response here - but could be anything, 
                    ' it's server dependent)
                    Dim reader As New StreamReader(WS)
                    Dim Output As String = reader.ReadToEnd
                    Answer.JsonContent = Output
                    reader.Close()
                    WS.Close()

                Else
                    Answer.JsonContent = "{}"

                    Answer.ErrorCode = "Nix145 - " & WR.StatusCode.ToString
                    Answer.ErrorMessage = "Error - " & Answer.ErrorCode & " - " & WR.StatusDescription
                End If
                WR.Close()

            Catch ex As Exception

                ' Here the message is replaced rather than appended, and JsonContent is an empty
                ' string, while the 401 and non-200 paths return {}.
                Answer.JsonContent = String.Empty

                Answer.ErrorCode = "Nix168"
                Answer.ErrorMessage = "Error / Reason - " & ex.Message

            End Try

        End If

        Return Answer


    End Function

#End Region

End Class
