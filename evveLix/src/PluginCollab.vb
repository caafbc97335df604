Imports System.Net
Imports evveLix.PluginCollab
Imports log4net
Imports RestSharp
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Text

''' <summary>
''' Wraps a contact service that is reached over HTTP with bearer tokens. InitCX must run first: it
''' fetches the token and the list of service/contact-list pairs into a CX_Collab_Info. Every other
''' public method reads Token, Collab_Url_To_Contact and Collab_tenant from that object to build its
''' requests. Results come back as QueryAnswer objects carrying JSON text plus an ErrorCode and
''' ErrorMessage. Request failures are caught and reported through those fields or logged to the
''' "DataAccess" log4net logger.
''' </summary>
Public Class PluginCollab
    Implements IDisposable

#Region "Dispose"
    ''' <summary>
    ''' Set on the first Dispose call so that repeated calls return immediately; only Dispose reads
    ''' it.
    ''' </summary>
    Private disposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Follows the usual dispose pattern shape: it marks the instance disposed once. The disposing
    ''' argument is not consulted, and no field of this class is released here.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.disposed Then
            Exit Sub
        End If

        Me.disposed = True
    End Sub
#End Region

    ''' <summary>
    ''' Connection state produced by InitCX and passed back into every request method. Token holds
    ''' the bearer token and Collab_ListTable holds the discovered service/contact-list pairs.
    ''' ErrorCode stays empty when InitCX got through both of its steps.
    ''' </summary>
    <Serializable()>
    Public Class CX_Collab_Info

        Public Designation As String
        Public Token As String
        Public Plugin As String
        Public URI As String
        ''' <summary>
        ''' InitCX sets this to the number of Collab_ListTable entries, which is one per contact
        ''' list across all services. InitCX always forces Views to 0.
        ''' </summary>
        Public Tables As Integer
        Public Views As Integer
        Public Collab_tenant As String
        ''' <summary>
        ''' Both IDs start at -1 in the default constructor. InitCX overwrites them with whatever
        ''' the CX_DESCRIPTION holds, which is 0 if the caller never set them.
        ''' </summary>
        Public Collab_ServiceID As Integer
        Public Collab_ContactListID As Integer
        Public Collab_Url_To_Contact As String
        ''' <summary>
        ''' Each entry is a string built by Collab_Tables: a leading double quote, then ServiceID,
        ''' ServiceType, ContactListID and list name joined by commas, for example
        ''' "12,Sales,5,Customers with only the opening quote. GetDBSchematic splits these entries
        ''' back on commas by position.
        ''' </summary>
        Public Collab_ListTable As ArrayList
        ''' <summary>
        ''' InitCX sets "10" when no token came back, "BK" when the token call threw, and "F33" when
        ''' building the list table threw.
        ''' </summary>
        Public ErrorCode As String
        Public ErrorMessage As String

        ''' <summary>
        ''' Strings start empty and IDs start at -1. Plugin is fixed to "Collaboration" here, while
        ''' the other constructor takes it as an argument.
        ''' </summary>
        Public Sub New()
            Designation = String.Empty
            Token = String.Empty
            URI = String.Empty
            Plugin = "Collaboration"
            Tables = 0
            Views = 0
            ErrorCode = String.Empty
            ErrorMessage = String.Empty
            Collab_tenant = String.Empty
            Collab_ServiceID = -1
            Collab_ContactListID = -1
            Collab_Url_To_Contact = String.Empty
            Collab_ListTable = New ArrayList
        End Sub
        ''' <summary>
        ''' Copies each argument into the matching field. The ArrayList is stored by reference, so
        ''' later changes the caller makes to that list show up in this object.
        ''' </summary>
        Public Sub New(ByVal Me_Designation As String, ByVal Me_Token As String, ByVal Me_Plugin As String, ByVal Me_URI As String, ByVal Me_Tables As Integer, ByVal Me_Views As Integer, ByVal Me_Collab_tenant As String, ByVal Me_Collab_ServiceID As Integer, ByVal Me_Collab_ContactListID As Integer, ByVal Me_Collab_Url_To_Contact As String, ByVal Me_Collab_ListTable As ArrayList, ByVal Me_ErrorCode As String, ByVal Me_ErrorMessage As String)
            Designation = Me_Designation
            Token = Me_Token
            Plugin = Me_Plugin
            URI = Me_URI
            Tables = Me_Tables
            Views = Me_Views
            ErrorCode = Me_ErrorCode
            ErrorMessage = Me_ErrorMessage


            Collab_tenant = Me_Collab_tenant
            Collab_ServiceID = Me_Collab_ServiceID
            Collab_ContactListID = Me_Collab_ContactListID
            Collab_Url_To_Contact = Me_Collab_Url_To_Contact

            Collab_ListTable = Me_Collab_ListTable

        End Sub

    End Class

    ''' <summary>
    ''' Input to InitCX. URI is the base address for the token endpoint, and the client and user
    ''' credentials feed the password grant. Collab_Url_To_Contact, the tenant and the two IDs are
    ''' copied into the resulting CX_Collab_Info. InitCX does not read Collab_ListTable here.
    ''' </summary>
    <Serializable()>
    Public Class CX_DESCRIPTION
        Public URI As String
        Public Collab_client_id As String
        Public Collab_client_secret As String
        Public Collab_scope As String
        Public Collab_tenant As String
        Public Collab_username As String
        Public Collab_password As String
        Public Collab_Url_To_Contact As String
        Public Collab_ServiceID As Integer
        Public Collab_ContactListID As Integer
        Public Collab_ListTable As ArrayList
        ''' <summary>
        ''' Only the user name, password and URI are initialised. The remaining strings stay Nothing
        ''' and the IDs stay 0 until the caller sets them.
        ''' </summary>
        Public Sub New()
            Collab_username = String.Empty
            Collab_password = String.Empty
            URI = String.Empty
        End Sub

        Public Sub New(ByVal Me_Collab_username As String, ByVal Me_Collab_password As String, ByVal Me_URI As String)
            Collab_username = Me_Collab_username
            Collab_password = Me_Collab_password
            URI = Me_URI
        End Sub

    End Class

    ''' <summary>
    ''' Runs two steps in order: a token request, then discovery of every service and its contact
    ''' lists. The first failing step sets ErrorCode and returns early. A result with an empty
    ''' ErrorCode therefore has a Token and a Collab_ListTable, though the list may still be empty
    ''' if the discovery helpers logged and swallowed their errors. Connection values are copied
    ''' first, so they are present even when authentication fails.
    ''' </summary>
    Public Function InitCX(aCX As CX_DESCRIPTION) As CX_Collab_Info
        ' In case of Collab, Going to give back the list of Service Tables and Views

        Dim l_CX_Collab_Info As New CX_Collab_Info

        l_CX_Collab_Info.URI = aCX.URI
        l_CX_Collab_Info.Collab_ServiceID = aCX.Collab_ServiceID
        l_CX_Collab_Info.Collab_ContactListID = aCX.Collab_ContactListID
        l_CX_Collab_Info.Collab_tenant = aCX.Collab_tenant
        l_CX_Collab_Info.Collab_Url_To_Contact = aCX.Collab_Url_To_Contact

        ' Obtain Access token 
        Dim l_RestSharp_RestRequest As RestSharp.RestRequest
        Dim l_RestSharp_IRestResponse As RestSharp.IRestResponse

        Dim l_Request_Info As String = String.Empty
        Try

            ' The relative resource "token" is resolved against aCX.URI, so URI must be the base
            ' address of the token endpoint.
            Dim cClient As New RestSharp.RestClient(aCX.URI)
            l_RestSharp_RestRequest = New RestSharp.RestRequest("token", RestSharp.Method.POST)

            ' RestSharp timeout in milliseconds. After 5 seconds the call gives up, and the
            ' resulting empty content leads to error "10".
            l_RestSharp_RestRequest.Timeout = 5000
            l_RestSharp_RestRequest.AddHeader("content-type", "multipart/form-data")
            l_RestSharp_RestRequest.AddHeader("cache-control", "no-cache")

            ' Resource owner password grant: the client credentials, scope, tenant, user name and
            ' password are all sent as form parameters in a single request.
            l_RestSharp_RestRequest.AddParameter("grant_type", "password")
            l_RestSharp_RestRequest.AddParameter("client_id", aCX.Collab_client_id)
            l_RestSharp_RestRequest.AddParameter("client_secret", aCX.Collab_client_secret)
            l_RestSharp_RestRequest.AddParameter("scope", aCX.Collab_scope)
            l_RestSharp_RestRequest.AddParameter("tenant", aCX.Collab_tenant)
            l_RestSharp_RestRequest.AddParameter("username", aCX.Collab_username)
            l_RestSharp_RestRequest.AddParameter("password", aCX.Collab_password)

            ' Request summary used in the "BK" log entry and the "F33" message. The client secret
            ' and password are written as *** so neither appears in that text.
            l_Request_Info = vbCrLf & "client_id:" & aCX.Collab_client_id & vbTab & "***" & vbTab & aCX.Collab_scope & vbTab & aCX.Collab_tenant & vbTab & aCX.Collab_username & vbTab & "***" & vbTab & aCX.Collab_Url_To_Contact & vbTab & aCX.Collab_ServiceID.ToString & vbTab & aCX.Collab_ContactListID.ToString

            l_RestSharp_IRestResponse = cClient.Execute(l_RestSharp_RestRequest)
            ' Empty content, as after a timeout or connection failure, skips parsing and leaves
            ' Token empty. Content that is not JSON makes JObject.Parse throw, which lands in the
            ' "BK" branch.
            If l_RestSharp_IRestResponse.Content <> String.Empty Then
                ' We receive something. 
                ' Process it and check. 

                Dim l_Json_RestSharp As JObject = JObject.Parse(l_RestSharp_IRestResponse.Content)
                ' A body without access_token yields Nothing. The check below treats that the same
                ' as an empty token, because VB's = compares Nothing equal to String.Empty.
                l_CX_Collab_Info.Token = CStr(l_Json_RestSharp.SelectToken("access_token"))

            End If

            ' Error "10": the message collects the URI, then RestSharp's error message, exception
            ' text and HTTP status description, each on its own line.
            If l_CX_Collab_Info.Token = String.Empty Then
                l_CX_Collab_Info.ErrorCode = "10"
                l_CX_Collab_Info.ErrorMessage = "Error [" & l_CX_Collab_Info.ErrorCode & "]: " & aCX.URI
                ' Each part has its own Try because ErrorException is Nothing when no transport
                ' exception occurred, and reading its Message would then throw. A missing part is
                ' skipped while the others are still appended.
                Try
                    l_CX_Collab_Info.ErrorMessage += vbCrLf & l_RestSharp_IRestResponse.ErrorMessage
                Catch

                End Try
                Try
                    l_CX_Collab_Info.ErrorMessage += vbCrLf & l_RestSharp_IRestResponse.ErrorException.Message
                Catch

                End Try
                Try
                    l_CX_Collab_Info.ErrorMessage += vbCrLf & l_RestSharp_IRestResponse.StatusDescription
                Catch

                End Try

                Return l_CX_Collab_Info
            End If
        Catch ex As Exception

            ' Reached when the token call or its JSON parsing throws. The masked request summary
            ' goes to the log together with the exception.
            l_CX_Collab_Info.ErrorCode = "BK"
            l_CX_Collab_Info.ErrorMessage = "Error [" & l_CX_Collab_Info.ErrorCode & "]: Bad Structuration. Access_Token; would not return the information. Targeted URL [" & aCX.URI & "] returned [" & ex.Message & "]"

            log4net.LogManager.GetLogger("DataAccess").Error("InitCX [" & l_Request_Info, ex)

            Return l_CX_Collab_Info
        End Try

        ' Obtain Access to all Tables and Views by default


        Try

            ' Collab_Tables and its helpers log and swallow their own request errors and return
            ' whatever they collected. This catch therefore only sees failures while assembling
            ' the entries, and a failed discovery can still come back as an empty list with no
            ' error code.
            l_CX_Collab_Info.Collab_ListTable = Collab_Tables(l_CX_Collab_Info)

            l_CX_Collab_Info.Tables = l_CX_Collab_Info.Collab_ListTable.Count
            ' Views is always 0 for this plugin; only tables are counted.
            l_CX_Collab_Info.Views = 0

        Catch ex As Exception

            l_CX_Collab_Info.Tables = 0
            l_CX_Collab_Info.Views = 0
            ' Error "F33": both counts are reset. The message shows the contact URL with tenant
            ' and ServiceID appended, followed by the masked request summary.
            l_CX_Collab_Info.ErrorCode = "F33"
            l_CX_Collab_Info.ErrorMessage = "Error [" & l_CX_Collab_Info.ErrorCode & "]: Structuration is not conform. URL [" & aCX.Collab_Url_To_Contact & "&tenant=" & aCX.Collab_tenant & "&ServiceID=" & aCX.Collab_ServiceID.ToString & "] is not known properly " & ex.Message & l_Request_Info
            Return l_CX_Collab_Info

        End Try

        Return l_CX_Collab_Info
    End Function


    ''' <summary>
    ''' Builds the flat list table. It makes one Collab_Tables_Get call for the tenant's services,
    ''' then one Collab_Tables call per service for its contact lists. Both helpers return
    ''' ArrayLists of two-item ArrayLists, which are read here by late-bound indexing. A service
    ''' with no contact lists contributes no entry.
    ''' </summary>
    Private Function Collab_Tables(aCX As CX_Collab_Info) As ArrayList
        ' we need to obtain the Metadata of the Service Information to get the list of all sharepoint tables that are associted to that particular table

        Dim l_INT_CMP_ServicesType As ArrayList
        Dim l_INT_CMP_ContactLists As ArrayList

        Dim l_AL_Collab_ListTable As New ArrayList

        l_INT_CMP_ServicesType = Collab_Tables_Get(aCX)

        ' Entries keep the order in which services and lists arrive, so all lists of one service
        ' are adjacent. GetDBSchematic relies on this to fetch each service only once.
        For cpt1 = 0 To l_INT_CMP_ServicesType.Count - 1
            l_INT_CMP_ContactLists = Collab_Tables(aCX, CInt(l_INT_CMP_ServicesType.Item(cpt1)(0)))

            For cpt2 = 0 To l_INT_CMP_ContactLists.Count - 1
                ' Example: service item (12, "Sales") and list item (5, "Customers") give the text
                ' 12,Sales,5,Customers preceded by a single double quote, with no closing quote.
                l_AL_Collab_ListTable.Add("""" & l_INT_CMP_ServicesType.Item(cpt1)(0).ToString & "," & l_INT_CMP_ServicesType.Item(cpt1)(1).ToString & "," & l_INT_CMP_ContactLists.Item(cpt2)(0).ToString & "," & l_INT_CMP_ContactLists.Item(cpt2)(1).ToString)
            Next
        Next

        Return l_AL_Collab_ListTable

    End Function

    ''' <summary>
    ''' Asks the contact service for the services available to the tenant. It returns one two-item
    ''' ArrayList per service: ServiceID as Integer and ServiceType as String. Any failure is logged
    ''' and yields the list collected so far, which may be empty.
    ''' </summary>
    Private Function Collab_Tables_Get(aCX As CX_Collab_Info) As ArrayList

        Dim l_ArrList As New ArrayList

        Dim l_cur As Integer

        ' Derives the service-list endpoint from the contact URL. The whole URL is lowercased so
        ' the "_api/" marker matches, and that marker is replaced by the ContactService.asmx path
        ' with op=GetListServicesByTenant. The tenant is then appended as given, followed by a
        ' fixed suffix from StringResourceCache. A URL without "_api/" is used as is apart from
        ' the lowercasing.
        Dim l_Url_Site As String = Replace(aCX.Collab_Url_To_Contact.ToLower, "_api/", "_VTI_BIN/ContactService/ContactService.asmx?op=GetListServicesByTenant") & "&tenant=" & aCX.Collab_tenant & StringResourceCache.GetString(-1393083173)

        Dim l_SP_req As WebRequest

        Try
            l_SP_req = WebRequest.Create(l_Url_Site)
            l_SP_req.Method = "POST"

            ' Uses the bearer token InitCX obtained; a rejected token surfaces as a WebException
            ' below.
            l_SP_req.Headers("Authorization") = "Bearer " & aCX.Token

            l_SP_req.ContentType = "application/json"
            l_SP_req.Timeout = 5000

            Dim l_cHttpWebRequest As HttpWebRequest = l_SP_req

            ' The body is the literal JSON text null, which is 4 bytes in UTF-8; that byte count
            ' also becomes ContentLength.
            Dim postParams As String = "null"

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postParams)

            ' Depending on the fact that the target implements a HTTP POST 
            ' We have to ad a POST body to the request
            ' set the content length 

            ' Set the ContentLength property of the WebRequest.
            l_SP_req.ContentLength = byteArray.Length
            ' Get the request stream.
            Dim dataStream As Stream = l_SP_req.GetRequestStream()
            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)
            ' Close the Stream object.
            dataStream.Close()

            Dim l_SP_response As HttpWebResponse = Nothing

            Try
                ' HttpWebRequest raises WebException for error statuses such as 401. Here every
                ' WebException is logged and the empty list is returned, with no distinction
                ' between a rejected token and other failures.
                l_SP_response = l_cHttpWebRequest.GetResponse()
            Catch eAuth As WebException
                ' means that we have an authentication issue there ()
                ' we return null one more time
                Dim err2 As HttpWebResponse = eAuth.Response
                ' depending on the Code of the error (Unathorized) the answer provided by the server is clear 
                ' if server receive a response with a wrong Authorization (token not good enought)
                ' indiates a response with "HTTP/1.1 401 Unauthorized ..."
                ' That's an expired token. 
                log4net.LogManager.GetLogger("DataAccess").Error("Collab_Tables_Get", eAuth)
                Return l_ArrList

            End Try

            ' Error statuses have already thrown above, so this test only separates 200 from other
            ' non-error codes. Those other codes are logged and give an empty list.
            If l_SP_response.StatusCode = HttpStatusCode.OK Then

                Dim receiveStream As Stream = l_SP_response.GetResponseStream()
                Dim readStream As StreamReader = New StreamReader(receiveStream)
                Dim ResultRead As String = readStream.ReadToEnd()

                If ResultRead <> String.Empty Then
                    Dim Json_WS As JObject = JObject.Parse(ResultRead)
                    ' The list lives under "xmlresponse". Calling ToString and then JArray.Parse
                    ' accepts it either as a real JSON array or as a string that itself holds JSON
                    ' array text.
                    Dim varxmlresponse As String = Json_WS.SelectToken("xmlresponse").ToString
                    Dim varjsonContent As JArray = JArray.Parse(varxmlresponse)
                    Dim ll_C As Integer = varjsonContent.Count

                    For l_cur = 0 To ll_C - 1

                        ' Each iteration re-parses xmlresponse and takes the element at index
                        ' l_cur, so it reads the same element as varjsonContent(l_cur) would.
                        Dim Contact_ServiceID As Integer = CInt(JArray.Parse(Json_WS.SelectToken("xmlresponse").ToString)(l_cur).SelectToken("ServiceID"))
                        Dim Contact_ServiceType As String = CStr(JArray.Parse(Json_WS.SelectToken("xmlresponse").ToString)(l_cur).SelectToken("ServiceType"))

                        Dim aa_ArrList As New ArrayList

                        ' Return a fixelength Array List

                        aa_ArrList.Add(Contact_ServiceID)
                        aa_ArrList.Add(Contact_ServiceType)

                        l_ArrList.Add(aa_ArrList)

                    Next

                End If

                readStream.Close()
                receiveStream.Close()


            Else
                log4net.LogManager.GetLogger("DataAccess").Error("Collab_Tables_Get [" & l_SP_response.StatusCode.ToString & "]" & l_SP_response.StatusDescription)
            End If

            l_SP_response.Close()

            Return l_ArrList

        Catch ex As Exception
            log4net.LogManager.GetLogger("DataAccess").Error("Collab_Tables_Get", ex)

        End Try

        Return l_ArrList

    End Function


    ''' <summary>
    ''' Lists the contact lists of one service using op=GetAllContactLists. It returns two-item
    ''' ArrayLists: ID as Integer and Name as String. Errors are logged with the ServiceID, and the
    ''' lists gathered before the failure are still returned.
    ''' </summary>
    Private Function Collab_Tables(aCX As CX_Collab_Info, aServiceID As Integer) As ArrayList

        Dim l_AL As New ArrayList
        Dim l_cur As Integer

        Try

            ' Parameters are appended with "&", so Collab_Url_To_Contact must already carry a
            ' query string. For example, a base ending in ?x=1 with tenant t1 and service 12 ends
            ' in ?x=1&tenant=t1&ServiceID=12&op=GetAllContactLists.
            Dim l_Url_Site As String = aCX.Collab_Url_To_Contact & "&tenant=" & aCX.Collab_tenant & "&ServiceID=" & aServiceID.ToString & "&op=GetAllContactLists"

            Dim l_SP_req As WebRequest = WebRequest.Create(l_Url_Site)
            l_SP_req.Method = "GET"
            l_SP_req.Headers("Authorization") = "Bearer " & aCX.Token
            l_SP_req.ContentType = "application/json"
            l_SP_req.Timeout = 5000
            Dim l_SP_response As WebResponse = l_SP_req.GetResponse()

            Dim receiveStream As Stream = l_SP_response.GetResponseStream()
            Dim readStream As StreamReader = New StreamReader(receiveStream)
            Dim ResultRead As String = readStream.ReadToEnd()
            ' The response is closed as soon as the body has been read into ResultRead; parsing
            ' below works only on that string.
            l_SP_response.Close()

            If ResultRead <> String.Empty Then

                Dim Json_WS As JObject = JObject.Parse(ResultRead)

                Dim varxmlresponse As String = Json_WS.SelectToken("xmlresponse").ToString
                Dim varjsonContent As JArray = JArray.Parse(varxmlresponse)
                Dim ll_C As Integer = varjsonContent.Count

                ' Follows the same parsing shape as Collab_Tables_Get, but reads the ID and Name
                ' fields.
                For l_cur = 0 To ll_C - 1

                    Dim ContactList_ID As Integer = CInt(JArray.Parse(Json_WS.SelectToken("xmlresponse").ToString)(l_cur).SelectToken("ID"))
                    Dim ContactList_Name As String = CStr(JArray.Parse(Json_WS.SelectToken("xmlresponse").ToString)(l_cur).SelectToken("Name"))

                    ' Return a fixelength Array List
                    Dim aa_ArrList As New ArrayList

                    aa_ArrList.Add(ContactList_ID)
                    aa_ArrList.Add(ContactList_Name)

                    l_AL.Add(aa_ArrList)

                Next


            End If

        Catch ex As Exception
            log4net.LogManager.GetLogger("DataAccess").Error("Collab_Tables [" & aServiceID.ToString, ex)
        End Try

        Return l_AL

    End Function

    ''' <summary>
    ''' Describes every discovered contact list as a table schema. For each distinct ServiceID in
    ''' Collab_ListTable, it fetches the GetAllContactLists data page by page and turns the
    ''' displayable, non-hidden columns into JSON fragments. Each page's column block is appended
    ''' once for every list entry of that service. The result is the text of a "Json_DataKeyMapping"
    ''' property holding an array, not a complete JSON object.
    ''' </summary>
    Public Function GetDBSchematic(CX As CX_Collab_Info) As QueryAnswer
        ' Reflection of Collaboration Structuration as a classical DataBase Schema

        Dim answer As New QueryAnswer     ' Standard message

        ' The array is opened here and closed after the loop. Fragments end with a comma, and
        ' RemoveSuffix strips the last one at the end.
        answer.JsonContent = """Json_DataKeyMapping"": [" & Chr(13)

        Dim i As Integer
        Dim l_cur As Integer

        Dim l_Full_System_Table_Name As String
        Dim l_Full_System_Table_NameA As String
        Dim l_Json_WS As JObject
        Dim l_colonne As String
        Dim pageUrl As String
        Dim request As WebRequest
        ' ServiceID of the last service fetched. It starts at -1, so the first entry triggers a
        ' fetch unless its ServiceID is itself -1.
        Dim l_previous As Integer = -1

        Dim l_ContactService_ContactListID As Integer
        Dim l_System_Column_Name As String

        ' Progress is written at log4net Error level, as are each page body and the final JSON
        ' below, so all of it appears wherever errors are logged.
        log4net.LogManager.GetLogger("DataAccess").Error("Nbre d'items: [" & CX.Collab_ListTable.Count.ToString)

        For i = 0 To CX.Collab_ListTable.Count - 1

            ' Reverses the Collab_Tables format. Quotes, brackets and spaces are removed before
            ' splitting, so "12,Sales,5,Customers with its leading quote gives tk = 12, Sales, 5,
            ' Customers. Spaces inside names are lost as well. Only the ServiceID in tk(0) drives
            ' the request.
            Dim token As String = Replace(CStr(CX.Collab_ListTable(i)), Chr(34), String.Empty)

            token = Replace(token, "[", String.Empty)
            token = Replace(token, "]", String.Empty)
            token = Replace(token, " ", String.Empty)

            Dim tk() As String = Split(token, ",")

            Dim l_ContactService_ServiceID As Integer = CInt(tk(0))
            l_ContactService_ContactListID = CInt(tk(2))

            pageUrl = CX.Collab_Url_To_Contact & "&tenant=" & CX.Collab_tenant & "&ServiceID=" & l_ContactService_ServiceID.ToString & "&op=GetAllContactLists"

            ' Consecutive entries with the same ServiceID are skipped, because one fetch already
            ' covers every list of that service. This relies on Collab_Tables keeping a service's
            ' lists adjacent.
            If l_previous = l_ContactService_ServiceID Then
                Continue For
            Else
                l_previous = l_ContactService_ServiceID
            End If

            log4net.LogManager.GetLogger("DataAccess").Error("[" & pageUrl)

            Try
                ' Paging: each response gives a NextPage URL that becomes the next request. The
                ' loop ends when NextPage is missing or empty, or when a page body is empty.
                Do
                    request = WebRequest.Create(pageUrl)

                    request.Method = "GET"
                    request.Headers("Authorization") = "Bearer " & CX.Token
                    request.ContentType = "application/json"
                    request.Timeout = 5000

                    Dim response As WebResponse = request.GetResponse()
                    Dim Stream_ReceiveStream As Stream = response.GetResponseStream()
                    Dim ReaderStreamRead As StreamReader = New StreamReader(Stream_ReceiveStream)
                    l_Full_System_Table_Name = ReaderStreamRead.ReadToEnd()
                    response.Close()

                    If l_Full_System_Table_Name <> String.Empty Then
                        log4net.LogManager.GetLogger("DataAccess").Error("[" & l_Full_System_Table_Name)
                        l_Json_WS = JObject.Parse(l_Full_System_Table_Name)
                        Dim l_Number As Integer = CInt(Val(l_Json_WS.SelectToken("Number")))
                        ' NextPage is read before the columns are processed. If parsing fails
                        ' further down, pageUrl already names the next page when the catch logs
                        ' it.
                        pageUrl = CStr(l_Json_WS.SelectToken("NextPage"))
                        Dim varxmlresponse As String = l_Json_WS.SelectToken("xmlresponse").ToString
                        Dim varjsonContent As JArray = JArray.Parse(varxmlresponse)
                        Dim l_Nbre_Colonnes As Integer = varjsonContent.Count
                        l_colonne = String.Empty

                        For j As Integer = 0 To l_Nbre_Colonnes - 1

                            ' Displayable is read as a nullable Boolean, so a missing flag counts
                            ' as False and the column is left out.
                            Dim column_Display As Boolean = CType(JArray.Parse(l_Json_WS.SelectToken("xmlresponse").ToString)(j).SelectToken("Displayable"), Boolean?).GetValueOrDefault()

                            If column_Display = True Then
                                l_System_Column_Name = JArray.Parse(l_Json_WS.SelectToken("xmlresponse").ToString)(j).SelectToken("Name").ToString

                                If Not Is_Hidden_Column(l_System_Column_Name) Then
                                    ' The Type code is mapped by Retrieve_Sharepoint_Type.
                                    ' Readable is inverted into the "Type" attribute, so a
                                    ' readable column gets "False".
                                    Dim Xtype As Integer = CInt(JArray.Parse(l_Json_WS.SelectToken("xmlresponse").ToString)(j).SelectToken("Type").ToString)
                                    Dim Readable As Boolean = CBool(JArray.Parse(l_Json_WS.SelectToken("xmlresponse").ToString)(j).SelectToken("Readable"))
                                    Dim Columndesc As String = JArray.Parse(l_Json_WS.SelectToken("xmlresponse").ToString)(j).SelectToken("Description").ToString
                                    Dim l_Column_Type As String = Retrieve_Sharepoint_Type(Xtype)

                                    Dim displayable As String = String.Empty
                                    ' Code 231 is the only type marked "Displayable" in the
                                    ' fragment; every other type gets an empty string for that
                                    ' attribute.
                                    If Xtype = 231 Then displayable = "Displayable"

                                    ' Example: column Name City, Description Town, Type 48 and
                                    ' Readable true give
                                    ' "City":{"ColumnName":"Town","Type":"False","ColumnType":"varchar","Displayable":""}.
                                    ' Double quotes are stripped from the description but not from
                                    ' the name.
                                    l_colonne += """" & l_System_Column_Name & """:{""ColumnName"":""" & Replace(Columndesc, Chr(34), String.Empty) & """,""Type"":""" & (Not Readable).ToString & """,""ColumnType"":""" & l_Column_Type & """,""Displayable"":""" & displayable & """},"
                                End If
                            End If

                        Next

                        ' Walks the whole list table again to emit the column block once per
                        ' contact list of the current service. Entries of other services are
                        ' skipped by the comparison below.
                        For l_cur = 0 To CX.Collab_ListTable.Count - 1

                            l_Full_System_Table_NameA = Replace(CStr(CX.Collab_ListTable(l_cur)), Chr(34), String.Empty)
                            l_Full_System_Table_NameA = Replace(l_Full_System_Table_NameA, "[", String.Empty)
                            l_Full_System_Table_NameA = Replace(l_Full_System_Table_NameA, "]", String.Empty)
                            l_Full_System_Table_NameA = Replace(l_Full_System_Table_NameA, " ", String.Empty)
                            Dim tab() As String = Split(l_Full_System_Table_NameA, ",")
                            ' Holds tab(0), the entry's ServiceID, which is what gets compared
                            ' with l_previous.
                            Dim l_ContactListID As Integer = CInt(tab(0))
                            l_ContactService_ContactListID = CInt(tab(2))

                            Dim Servicename As String = "[SYSTEMCOLLABID]." & tab(0) & "." & tab(2)
                            Dim ListName As String = """ContactListID"":" & tab(1) & ", ""ContactListName"":""" & tab(3)
                            ' A match means this entry belongs to the service just fetched, so
                            ' this page's column block is appended. For example, two lists under
                            ' one service with a two-page result append four blocks.
                            If l_previous = l_ContactListID Then

                                answer.JsonContent &= Replace(Replace(l_colonne, "{Servicename}", Servicename), "{ListName}", ListName)

                            End If
                        Next

                    Else
                        ' An empty body ends paging for this service.
                        pageUrl = String.Empty
                    End If

                Loop While pageUrl <> String.Empty

            Catch ex As Exception
                ' A failure replaces all content gathered so far with "R99J-4" and sets error
                ' "R99J 5". The outer loop still continues, so later services append their
                ' fragments after that text.
                log4net.LogManager.GetLogger("DataAccess").Error("Error [" & pageUrl, ex)
                answer.ErrorCode = "R99J 5"
                answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & ex.Message
                answer.JsonContent = "R99J-4"

            End Try

        Next

        ' Removes the trailing comma left by the last fragment before the array is closed.
        answer.JsonContent = DataHelpers.RemoveSuffix(answer.JsonContent, ",")

        answer.JsonContent &= "]" & Chr(13) & Chr(13)
        log4net.LogManager.GetLogger("DataAccess").Error("[" & answer.JsonContent)

        Return answer
    End Function

    ''' <summary>
    ''' Compares the column name with a fixed set of names held in StringResourceCache. A match
    ''' keeps the column out of the schema built by GetDBSchematic.
    ''' </summary>
    Private Function Is_Hidden_Column(aColumnName As String) As Boolean
        ' Columns that are not exposed in the schema

        If aColumnName = StringResourceCache.GetString(-1393084335) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084321) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084299) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084411) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084393) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084369) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084358) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083959) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083945) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083932) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083918) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084025) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084009) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083993) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393083978) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084090) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084078) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084061) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084043) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084143) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084128) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393084107) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393088829) Then
            Is_Hidden_Column = True
        ElseIf aColumnName = StringResourceCache.GetString(-1393088813) Then
            Is_Hidden_Column = True
        Else
            Is_Hidden_Column = False
        End If

    End Function

    ''' <summary>
    ''' Maps the numeric column type reported by the service to the label written as ColumnType. For
    ''' example, 48 gives "varchar" and 108 gives "int".
    ''' </summary>
    Private Function Retrieve_Sharepoint_Type(Xtype As Integer) As String

        If Xtype = 48 Then
            Retrieve_Sharepoint_Type = "varchar"
        ElseIf Xtype = 52 Then
            Retrieve_Sharepoint_Type = "Date"
        ElseIf Xtype = 56 Then
            Retrieve_Sharepoint_Type = "File"
        ElseIf Xtype = 61 Then
            Retrieve_Sharepoint_Type = "guid"
        ElseIf Xtype = 104 Then
            Retrieve_Sharepoint_Type = "Choice"
        ElseIf Xtype = 108 Then
            Retrieve_Sharepoint_Type = "int"
        ElseIf Xtype = 127 Then
            Retrieve_Sharepoint_Type = "Bit"
        ElseIf Xtype = 189 Then
            Retrieve_Sharepoint_Type = "Time"
        ElseIf Xtype = 231 Then
            Retrieve_Sharepoint_Type = "uniqueidentifier"
        Else
            ' Unknown codes are passed through as decimal text, so 99 becomes "99" in ColumnType.
            Retrieve_Sharepoint_Type = Xtype.ToString

        End If

    End Function

    ''' <summary>
    ''' Runs a search against CX.URI &amp; "/query". Search must be a JSON array of objects with
    ''' ColumnName and ColumnValue properties. Each item becomes both a returned field and a query
    ''' condition. The raw response text is returned as JsonContent after a few string replacements.
    ''' </summary>
    Public Function Search_Query(CX As CX_Collab_Info, Table As String, Search As String) As QueryAnswer

        Dim answer As New QueryAnswer

        Dim l_ColumnsName As String
        Dim l_ColumnsValue As String

        Try

            l_ColumnsValue = "{"
            l_ColumnsName = String.Empty

            ' A Search that is not a JSON array throws here and ends in error "1Api6.3".
            Dim Json As JArray = JArray.Parse(Search)
            Dim TokenSet As List(Of JToken) = Json.Children.ToList

            If TokenSet.Count > 0 Then
                Dim l_Col_Name As String
                Dim l_Col_Value As String
                For Each Item As JToken In TokenSet
                    l_Col_Name = String.Empty
                    l_Col_Value = String.Empty
                    ' Properties other than ColumnName and ColumnValue are ignored. If either
                    ' appears twice in one item, the last occurrence wins.
                    For Each prop As JProperty In Item
                        prop.CreateReader()
                        If prop.Name.ToString = "ColumnName" Then
                            l_Col_Name = CStr(prop.Value)
                        ElseIf prop.Name.ToString = "ColumnValue" Then
                            l_Col_Value = CStr(prop.Value)
                        End If

                    Next

                    ' Builds the field list: names are quoted and comma-separated, for example
                    ' "City","Age" once the final comma is removed.
                    l_ColumnsName &= """" & l_Col_Name & ""","

                    ' An empty ColumnValue becomes a JSON null condition for that column.
                    If l_Col_Value = String.Empty Then
                        l_ColumnsValue &= """" & l_Col_Name & """:null,"
                    Else
                        ' The value is inserted between brackets without quoting, so it must
                        ' already be JSON text. ColumnValue 5 gives "Age":[5], while a string
                        ' condition must carry its own quotes, so "Paris" with quotes gives
                        ' "City":["Paris"].
                        l_ColumnsValue &= """" & l_Col_Name & """:[" & l_Col_Value & "],"
                    End If

                Next

            End If

            l_ColumnsValue = DataHelpers.RemoveSuffix(l_ColumnsValue, ",")
            l_ColumnsName = DataHelpers.RemoveSuffix(l_ColumnsName, ",")

            l_ColumnsValue &= " }"

            Dim l_SP_req As WebRequest = WebRequest.Create(CX.URI & "/query")
            l_SP_req.Method = "POST"
            l_SP_req.Headers("Authorization") = "Bearer " & CX.Token
            ' Lets HttpWebRequest inflate gzip or deflate responses, so ReadToEnd below receives
            ' plain text.
            CType(l_SP_req, HttpWebRequest).AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            l_SP_req.ContentType = "application/json"
            Dim l_cHttpWebRequest As HttpWebRequest = l_SP_req

            ' Example: Search [{"ColumnName":"Age","ColumnValue":"5"}] with Table T gives
            ' LogicalName "T", Query {"Age":[5] } and ReturnFields ["Age"]. The row count of 100,
            ' ascending order and empty sort field are fixed.
            Dim postParams As String = " {""searchRequest"": {""LogicalName"": """ & Table & """, ""Query"": " & l_ColumnsValue & ", ""Rows"": 100, ""ReturnFields"": [" & l_ColumnsName & "], ""Asc"": true, ""SortField"": null, ""FPRelativeUrl"": ""/"", ""AllAllowed"": false, ""WriteAllowed"": true } }"

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postParams)

            ' Depending on the fact that the target implements a HTTP POST 
            ' We have to ad a POST body to the request
            ' set the content length 

            ' Set the ContentLength property of the WebRequest.
            l_SP_req.ContentLength = byteArray.Length
            ' Get the request stream.
            Dim dataStream As Stream = l_SP_req.GetRequestStream()
            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)
            ' Close the Stream object.
            dataStream.Close()

            Dim l_SP_response As HttpWebResponse = Nothing

            Try
                ' A 401 is reported as error "6.1c" with the server's status description and
                ' JsonContent "null". Any other WebException is rethrown to the outer catch and
                ' becomes "1Api6.3".
                l_SP_response = l_cHttpWebRequest.GetResponse()
            Catch eAuth As WebException
                ' means that we have an authentication issue there ()
                ' we return null one more time
                Dim err2 As HttpWebResponse = eAuth.Response
                ' depending on the Code of the error (Unathorized) the answer provided by the server is clear 
                ' if server receive a response with a wrong Authorization (token not good enought)
                ' indiates a response with "HTTP/1.1 401 Unauthorized ..."
                ' That's an expired token. 
                If Not err2 Is Nothing AndAlso err2.StatusCode = HttpStatusCode.Unauthorized Then
                    answer.JsonContent = "null"
                    answer.ErrorCode = "6.1c"
                    answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & err2.StatusDescription
                    Return answer
                Else
                    Throw
                End If
            End Try


            ' Error statuses have already thrown, so the else branch only sees other non-error
            ' codes. It reports them as "1ApiK" followed by the status name, for example
            ' 1ApiKAccepted.
            If l_SP_response.StatusCode = HttpStatusCode.OK Then

                Dim receiveStream As Stream = l_SP_response.GetResponseStream()
                Dim readStream As StreamReader = New StreamReader(receiveStream)
                Dim ResultRead As String = readStream.ReadToEnd()

                If ResultRead <> String.Empty Then
                    ResultRead = Replace(ResultRead, "\u0027", String.Empty)
                    ResultRead = Replace(ResultRead, "\u003c75c64185-34e2-49aa-8636-03e57bb5e990", Chr(39))
                    ResultRead = Replace(ResultRead, "\/div\u003e\""", "/div")
                End If

                answer.JsonContent = ResultRead
                readStream.Close()
                receiveStream.Close()

            Else
                answer.JsonContent = "null"
                answer.ErrorCode = "1ApiK" & l_SP_response.StatusCode.ToString
                answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & l_SP_response.StatusDescription

            End If

            l_SP_response.Close()

        Catch ex As Exception
            ' Any other failure, including a malformed Search, gives error "1Api6.3" with
            ' JsonContent "null".
            answer.JsonContent = "null"
            answer.ErrorCode = "1Api6.3"
            answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & ex.Message
        End Try

        Return answer
    End Function


    ''' <summary>
    ''' Is a complex API that needs to scann all Value in all DataBase
    ''' 
    ''' As Collaboration Does not offer the possibility to "directly" refer to a record (Not Published API that is ...)
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="QUERY_DESCRI"></param>
    ''' <returns>we had to resolve the complexity of table and view in that very particualr case.
    ''' Table => ServiceID.ContactListID
    ''' View => SystemCOLLABID.NOM_DE_LA_TABLE_SPO.[Collab::listId]</returns>
    Public Function Select_A_Record(CX As CX_Collab_Info, QUERY_DESCRI As CX_REQUEST, isInContactManagement_Version As String) As QueryAnswer

        ' Reads one record by its key. QUERY_DESCRI.Table names the service and contact list,
        ' PK_value gives the record id, and isInContactManagement_Version selects the
        ' ContactListCol and AppName parameters. Only the columns listed in
        ' QUERY_DESCRI.DB_Columns are returned, in the form
        ' {"Data_Collab":[{"Name":...,"Value":...}]}.
        Dim answer As New QueryAnswer

        Dim l_SP_resp As HttpWebResponse
        Dim l_SP_req As WebRequest
        Dim l_ColumnsName As String
        Dim i As Integer
        Dim l_Full_System_Table_Name As String = String.Empty

        ' Defaults sent as AppName and ContactListCol when the version argument is empty or not
        ' recognised.
        Dim system_Collab As String = "SYSTEMCOLLABID.DEMOTABLE.[COLLAB::listId]"
        Dim systemCOLLAB_ID As String = "SYSTEMCOLLABID"

        Dim l_ColumnName As String

        ' "Abc.MyApp", with the dot not at position 0, gives ContactListCol "abc" in lower case
        ' and AppName "MyApp". The exact values "SYSTEMCOLLABID" or "WAIDTITIONSYSTEMCOLLABID"
        ' become ContactListCol with the default AppName. Anything else, including a leading dot,
        ' keeps both defaults. Only the first two dot-separated parts are used.
        If isInContactManagement_Version <> String.Empty Then
            Try
                If isInContactManagement_Version.IndexOf(".") > 0 Then
                    Dim tk As String() = Split(isInContactManagement_Version, ".")
                    systemCOLLAB_ID = tk(0).ToLower

                    system_Collab = tk(1)
                ElseIf isInContactManagement_Version = "SYSTEMCOLLABID" Or isInContactManagement_Version = "WAIDTITIONSYSTEMCOLLABID" Then
                    systemCOLLAB_ID = isInContactManagement_Version
                Else
                    systemCOLLAB_ID = "SYSTEMCOLLABID"
                End If
            Catch
            End Try
        End If

        Try

            ' Without a key no request is sent; only ErrorCode "ap85t" and its message are set.
            If QUERY_DESCRI.PK_value = String.Empty Then
                answer.ErrorMessage = "Error: In a select Need to document a PK Value. Unable to provide a valided answer"
                answer.ErrorCode = "ap85t"
            Else

                ' Table is read as [SYSTEMCOLLABID].ServiceID.ContactListID. For example,
                ' "[SYSTEMCOLLABID].12.5" gives ServiceID "12" and ContactListID "5". A Table with
                ' no second dot-separated part throws and ends in "AZ08".
                Dim l_ContactService_ServiceID As String = Split(Replace(QUERY_DESCRI.Table, "[SYSTEMCOLLABID].", String.Empty), ".")(0)
                Dim l_ContactService_ContactListID As String = Split(Replace(QUERY_DESCRI.Table, "[SYSTEMCOLLABID].", String.Empty), ".")(1)

                ' Every value taken from the request is escaped with Uri.EscapeDataString. The
                ' base contact URL and the tenant are inserted as they are.
                l_Full_System_Table_Name = CX.Collab_Url_To_Contact & "&tenant=" & CX.Collab_tenant & "&ServiceID=" & Uri.EscapeDataString(l_ContactService_ServiceID.ToString) & "&ContactListID=" & Uri.EscapeDataString(l_ContactService_ContactListID.ToString) & "&id=" & Uri.EscapeDataString(QUERY_DESCRI.PK_value) & "&ContactListCol=" & Uri.EscapeDataString(systemCOLLAB_ID) & "&AppName=" & Uri.EscapeDataString(system_Collab)

                l_SP_req = WebRequest.Create(l_Full_System_Table_Name)

                Dim l_cHttpWebRequest As HttpWebRequest = l_SP_req

                l_SP_req.Method = "GET"
                l_SP_req.Headers("Authorization") = "Bearer " & CX.Token

                l_SP_req.ContentType = "application/json"
                l_SP_req.Timeout = 5000

                l_SP_resp = Nothing

                Try
                    ' Uses the same 401 rule as Search_Query: "6.1c" with JsonContent "null".
                    ' Other WebExceptions fall through to "AZ08", whose message includes the full
                    ' request URL.
                    l_SP_resp = l_cHttpWebRequest.GetResponse
                Catch eAuth As WebException
                    ' means that we have an authentication issue there ()
                    ' we return null one more time
                    Dim l_SP_resp_Auth As HttpWebResponse = eAuth.Response
                    ' depending on the Code of the error (Unathorized) the answer provided by the server is clear 
                    ' if server receive a response with a wrong Authorization (token not good enought)
                    ' indiates a response with "HTTP/1.1 401 Unauthorized ..."
                    If Not l_SP_resp_Auth Is Nothing AndAlso l_SP_resp_Auth.StatusCode = HttpStatusCode.Unauthorized Then
                        answer.JsonContent = "null"
                        answer.ErrorCode = "6.1c"
                        answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & l_SP_resp_Auth.StatusDescription
                        Return answer
                    Else
                        Throw
                    End If
                End Try

                ' Non-200 success codes give "AZ07" followed by the status name.
                If l_SP_resp.StatusCode = HttpStatusCode.OK Then

                    Dim Stream_ReceiveStream As Stream = l_SP_resp.GetResponseStream

                    Dim ReaderStreamRead As StreamReader = New StreamReader(Stream_ReceiveStream)

                    Dim ResponseFromServer As String = ReaderStreamRead.ReadToEnd

                    answer.JsonContent = "{""Data_Collab"":["
                    l_ColumnsName = String.Empty

                    ' The record sits under "xmlresponse" as an object keyed by column name, and
                    ' each entry is an object holding a "Value". If xmlresponse is not an object,
                    ' the cast fails and the result is "AZ08".
                    Dim l_Json_WS As JObject = CType(JObject.Parse(ResponseFromServer).SelectToken("xmlresponse"), JObject)

                    For i = 0 To QUERY_DESCRI.DB_Columns.Count - 1
                        l_ColumnName = QUERY_DESCRI.DB_Columns(i).ColumnName

                        Try
                            ' Serialising and re-parsing for each column leaves the data
                            ' unchanged. SelectToken treats the column name as a JSON path, so a
                            ' name containing dots or brackets is resolved as a path. A column
                            ' absent from the response throws inside this Try and is silently left
                            ' out.
                            Dim l_Result As JObject = CType(JObject.Parse(l_Json_WS.ToString).SelectToken(l_ColumnName), JObject)
                            Dim l_LastValue As String = CStr(JObject.Parse(l_Result.ToString).SelectToken("Value"))
                            ' JsonConvert.ToString quotes and escapes the value, and a null Value
                            ' becomes "". Example: Value Paris for column City gives {"Name":
                            ' "City", "Value": "Paris"}, preceded by four tabs.
                            l_ColumnsName &= vbTab & vbTab & vbTab & vbTab & "{""Name"": """ & l_ColumnName & """, ""Value"": " & Newtonsoft.Json.JsonConvert.ToString(If(l_LastValue, String.Empty)) & "},"
                        Catch

                        End Try

                    Next

                    ' Drops the comma after the last column entry before the array is closed.
                    l_ColumnsName = DataHelpers.RemoveSuffix(l_ColumnsName, ",")

                    answer.JsonContent &= l_ColumnsName & "]}"


                Else
                    answer.JsonContent = "null"
                    answer.ErrorCode = "AZ07" & l_SP_resp.StatusCode.ToString
                    answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & l_SP_resp.StatusDescription

                End If
                l_SP_resp.Close()

            End If

        Catch ex As Exception
            answer.JsonContent = "null"
            answer.ErrorCode = "AZ08"
            answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & ex.Message & " " & l_Full_System_Table_Name
        End Try

        Return answer
    End Function


    ''' <summary>
    ''' Writes column values of one record with a PATCH request. PK_value must convert to an
    ''' integer. Table and the version argument are parsed as in Select_A_Record. The body has the
    ''' form {"DataToSave":{...}} and is built from QUERY_DESCRI.DB_Columns. On HTTP 200 the
    ''' server's body is returned unchanged as JsonContent.
    ''' </summary>
    Public Function Update_A_Record(CX As CX_Collab_Info, QUERY_DESCRI As CX_REQUEST, isInContactManagement_Version As String) As QueryAnswer

        Dim data_In As String
        Dim data_In_Source As String

        Dim answer As New QueryAnswer

        Dim data_Inn As String
        Dim request As WebRequest
        Dim response As HttpWebResponse
        Dim l_Full_Systerm_Table_Name As String = String.Empty
        data_In = String.Empty

        Dim byties As Byte()
        Dim col As COLUMN_DESCRI

        Dim system_Collab As String = "SYSTEMCOLLABID.DEMOTABLE.[COLLAB::listId]"
        Dim systemCOLLAB_ID As String = "SYSTEMCOLLABID"

        If isInContactManagement_Version <> String.Empty Then
            Try
                If isInContactManagement_Version.IndexOf(".") > 0 Then
                    Dim tk As String() = Split(isInContactManagement_Version, ".")
                    systemCOLLAB_ID = tk(0).ToLower

                    system_Collab = tk(1)
                ElseIf isInContactManagement_Version = "SYSTEMCOLLABID" Or isInContactManagement_Version = "WAIDTITIONSYSTEMCOLLABID" Then
                    systemCOLLAB_ID = isInContactManagement_Version
                Else
                    systemCOLLAB_ID = "SYSTEMCOLLABID"
                End If
            Catch
            End Try
        End If

        ' A missing key returns "28py2" without sending any request.
        If QUERY_DESCRI.PK_value = String.Empty Then
            answer.ErrorMessage = "Error: In a update Need to document a PK Value. Unable to provide a valided answer"
            answer.ErrorCode = "28py2"
        Else

            Try

                ' CInt makes a non-numeric PK_value throw, which the catch reports as "J29u6". A
                ' fractional key is rounded, so "12.7" is sent as id=12.7 and also as 13 after the
                ' fixed StringResourceCache parameter.
                Dim l_ContactService_ContactListID As Integer = CInt(QUERY_DESCRI.PK_value)

                Dim l_ContactService_ServiceID As String = Split(Replace(QUERY_DESCRI.Table, "[SYSTEMCOLLABID].", String.Empty), ".")(0)
                Dim l_ContactService_ContactListID_ As String = Split(Replace(QUERY_DESCRI.Table, "[SYSTEMCOLLABID].", String.Empty), ".")(1)

                l_Full_Systerm_Table_Name = CX.Collab_Url_To_Contact & "&tenant=" & CX.Collab_tenant & "&ServiceID=" & Uri.EscapeDataString(l_ContactService_ServiceID.ToString) & "&ContactListID=" & Uri.EscapeDataString(l_ContactService_ContactListID_.ToString) & "&id=" & Uri.EscapeDataString(QUERY_DESCRI.PK_value) & StringResourceCache.GetString(-1393089520) & l_ContactService_ContactListID.ToString & "&ContactListCol=" & Uri.EscapeDataString(systemCOLLAB_ID) & "&AppName=" & Uri.EscapeDataString(system_Collab)

                request = WebRequest.Create(l_Full_Systerm_Table_Name)
                ' PATCH with a JSON body. As in the POST requests, ContentLength is set from the
                ' UTF-8 byte count before the body is written.
                request.Method = "PATCH"
                request.Headers("Authorization") = "Bearer " & CX.Token
                request.ContentType = "application/json"
                request.Timeout = 5000

                Dim l_cHttpWebRequest As HttpWebRequest = request

                ' The request header Data
                data_In = "{""DataToSave"":{"

                For Each col In QUERY_DESCRI.DB_Columns
                    data_Inn = col.ColumnValue.ToString
                    ' A value wrapped in double quotes has both quotes removed, so "abc" with its
                    ' quotes becomes abc. A value quoted on one side only is left as is. A Nothing
                    ' ColumnValue throws on ToString and ends in "J29u6".
                    If data_Inn.LastIndexOf("""") = data_Inn.Length - 1 And data_Inn.IndexOf("""") = 0 Then
                        data_Inn = DataHelpers.RemoveSuffix(data_Inn, """")
                        ' The result space between "" is not considerer as string
                        data_Inn = data_Inn.Substring(1)
                    End If

                    data_In_Source = data_Inn

                    data_In_Source = Replace(data_In_Source, "/(", "<")
                    data_In_Source = Replace(data_In_Source, ")/", ">")
                    data_In_Source = Replace(data_In_Source, """,""", "[""], [""")
                    data_In_Source = Replace(data_In_Source, "[""], [""", """,""")
                    data_In_Source = Replace(data_In_Source, "\u003c", "<")
                    data_In_Source = Replace(data_In_Source, "\u003e", ">")
                    data_In_Source = Replace(data_In_Source, """ ", """")
                    data_In_Source = Replace(data_In_Source, "&nbsp", " ")
                    data_In_Source = Replace(data_In_Source, StringResourceCache.GetString(-1393089132), StringResourceCache.GetString(-1393089124))

                    ' The value is written between quotes without JSON escaping, after the
                    ' replacements above. For column City and value Paris, this adds
                    ' "City":"Paris",.
                    data_In &= """" & col.ColumnName.ToString & """:""" & data_In_Source & Chr(34) & ","

                    ' After every column, the same fixed StringResourceCache texts and a double
                    ' quote are appended. They therefore appear once per column, not once per
                    ' request.
                    data_In += StringResourceCache.GetString(-1393089203)
                    data_In += StringResourceCache.GetString(-1393089184)
                    data_In += StringResourceCache.GetString(-1393089156)
                    data_In += StringResourceCache.GetString(-1393089251)
                    data_In += StringResourceCache.GetString(-1393089222)
                    data_In += StringResourceCache.GetString(-1393089834)
                    data_In += """"
                Next

                data_In = DataHelpers.RemoveSuffix(data_In, ",")

                ' Closes DataToSave and the outer object.
                data_In &= "}}"

                byties = System.Text.Encoding.UTF8.GetBytes(data_In)

                ' Depending on the fact that the target implements a HTTP POST 
                ' We have to ad a POST body to the request
                ' set the content length 

                ' Set the ContentLength property of the WebRequest.
                request.ContentLength = byties.Length
                ' Get the request stream.
                Dim dataStream As Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                dataStream.Write(byties, 0, byties.Length)
                ' Close the Stream object.
                dataStream.Close()

                response = Nothing

                Try
                    ' Uses the same 401 rule: "6.1c" with JsonContent "null". Other WebExceptions
                    ' go to "J29u6".
                    response = l_cHttpWebRequest.GetResponse

                Catch eAuth As WebException
                    Dim httpResp As HttpWebResponse = eAuth.Response
                    If Not httpResp Is Nothing AndAlso httpResp.StatusCode = HttpStatusCode.Unauthorized Then
                        answer.JsonContent = "null"
                        answer.ErrorCode = "6.1c"
                        answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & httpResp.StatusDescription
                        Return answer
                    Else
                        Throw
                    End If

                End Try

                ' Other success codes give "1ApiK" plus the status name, the same code family that
                ' Search_Query uses.
                If response.StatusCode = HttpStatusCode.OK Then

                    Dim Stream_ReceiveStream As Stream = response.GetResponseStream

                    Dim ReaderStreamRead As StreamReader = New StreamReader(Stream_ReceiveStream)

                    Dim ResponseFromServer As String = ReaderStreamRead.ReadToEnd

                    answer.JsonContent = ResponseFromServer

                    ReaderStreamRead.Close()
                    Stream_ReceiveStream.Close()


                Else
                    answer.JsonContent = "null"
                    answer.ErrorCode = "1ApiK" & response.StatusCode.ToString
                    answer.ErrorMessage = "Error [" & answer.ErrorCode & "]: " & response.StatusDescription

                End If
                response.Close()

            Catch ex As Exception
                ' Here a failure leaves JsonContent empty rather than "null". The message carries
                ' the request URL and the whole body text.
                answer.JsonContent = String.Empty
                answer.ErrorCode = "J29u6"
                answer.ErrorMessage = "Error [J29u6]: " & ex.Message & " " & l_Full_Systerm_Table_Name & " " & data_In
            End Try

        End If

        Return answer
    End Function

End Class
