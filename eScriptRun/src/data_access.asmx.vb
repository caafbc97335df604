Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Script.Services
Imports evveLix
Imports Newtonsoft.Json.Linq
Imports System.Configuration
Imports System.Net
Imports System.Net.Mail
Imports System.Text.Encoding
Imports System.Web.Script.Serialization
Imports System.Text
Imports log4net
Imports log4net.Repository.Hierarchy
Imports RestSharp
Imports RestSharp.Authenticators

''' <summary>
''' Publishes data access for scripts as an ASMX web service, and ScriptService lets client script
''' call these methods with JSON. Most methods first require Session("Travail") to be set and True.
''' They then make sure the connection id (Cx) is loaded through FillGuidCxInCaseOfNecessary. That
''' function caches an ArrayList {plugin name, plugin connection info} in Application state under
''' the Cx id. The callers read element 0 to choose a plugin class and cast element 1 to that
''' plugin's info type. Plugin failures come back as text in the return value rather than being
''' thrown.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://dataservice.example/RunDB_Access/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<ToolboxItem(False)>
<ScriptService()>
Public Class data_access
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Answers True with no session gate and no connection lookup, so a caller can tell the service
    ''' responds even while Session("Travail") is not set.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function HeartBeat() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Runs a raw SELECT text (Request) on connection GuidCx and returns the plugin's JsonContent
    ''' on success. The order matters: first the session gate, then the non-empty checks, then
    ''' FillGuidCxInCaseOfNecessary, and only then the Select Case. The Select Case indexes
    ''' Application(GuidCx) directly and needs the cached entry to exist. From is used only in the
    ''' log line. Error texts pass through RestoreTags and get creator_marker_tag appended.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function SelectQuery(ByVal From As String, ByVal GuidCx As String, ByVal Request As String, ByVal Guid_Company As String) As String
        ' Every logging call in this class fetches the logger named "RollingLogFileAppender" by
        ' name at the point of use; no logger is kept in a field.
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        ' Logged before the session gate, so rejected calls still leave a debug entry that holds
        ' the full Request text.
        LOGGER.Debug("SelectQuery from : " + From + " - Cx :" + GuidCx + " - Request :" + Request)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            ' "@BACK@" is the fixed marker returned whenever the session is not flagged; callers
            ' get it instead of data or an error text.
            Return "@BACK@"
        End If

        ' Each check returns the same "Wrong parameters" text, so the caller cannot tell which
        ' argument was missing; Nothing and "" are treated alike.
        If String.IsNullOrEmpty(GuidCx) Or String.IsNullOrEmpty(GuidCx) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Request) Or String.IsNullOrEmpty(Request) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "Wrong parameters"
        End If

        'check if Cx is in memory
        Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
        ' An empty string means the connection entry exists and reports no error. Any other text
        ' means Application(GuidCx) may be absent or hold a failed connection, so the method stops
        ' before indexing it.
        If jsonResponse <> String.Empty Then
            Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
        End If

        ' Element 0 is the plugin name string stored by FillGuidCxInCaseOfNecessary. Select Case
        ' compares it case-sensitively, so it must be spelled exactly "SQL_Server" or
        ' "MySql_Maria" to reach these branches.
        Select Case Application(GuidCx)(0).ToString
            Case "SQL_Server" 'SQL Server
                ' A plugin object is created and disposed per call; only the connection info kept
                ' in Application state lives across requests.
                Using plugin As PluginSQL = New PluginSQL
                    ' Element 1 is the info object returned by the plugin's InitCX. The CType must
                    ' match the plugin named in element 0, or an InvalidCastException is thrown.
                    Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(GuidCx)(1), PluginSQL.CX_SQL_Info)
                    Dim answer As QueryAnswer = plugin.Select_Query(CX_DB, Request)
                    ' An empty ErrorCode is the success signal for every QueryAnswer checked in
                    ' this class; JsonContent is then returned unchanged.
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "MySql_Maria" 'mySql
                Using plugin As PluginMySQL = New PluginMySQL
                    Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(GuidCx)(1), PluginMySQL.CX_MySQL_Info)
                    Dim answer As QueryAnswer = plugin.Select_Query(CX_DB, Request)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "NIXXIS" 'NIXXIS
                Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(GuidCx)(1), PluginNIXXIS.CX_NIXXIS_Info)
        End Select

        ' Reached when no Case above returned, that is for any plugin name these branches do not
        ' answer for.
        Return "Plugin not supported"

    End Function

    ''' <summary>
    ''' Same flow as SelectQuery, but the Request text goes to the plugin's Update_Query. Success
    ''' returns the plugin's JsonContent; failure returns its ErrorMessage after "An error occured -
    ''' ".
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function UpdateQuery(ByVal From As String, ByVal GuidCx As String, ByVal Request As String, ByVal Guid_Company As String) As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        LOGGER.Debug("UpdateQuery from : " + From + " - Cx :" + GuidCx + " - Request :" + Request)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        If String.IsNullOrEmpty(GuidCx) Or String.IsNullOrEmpty(GuidCx) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Request) Or String.IsNullOrEmpty(Request) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "Wrong parameters"
        End If

        'check if Cx is in memory
        Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
        ' Stops here for the same reason as in SelectQuery: a failed or missing connection entry
        ' must not be indexed below.
        If jsonResponse <> String.Empty Then
            Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
        End If

        Select Case Application(GuidCx)(0).ToString
            Case "SQL_Server" 'SQL Server
                Using plugin As PluginSQL = New PluginSQL
                    Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(GuidCx)(1), PluginSQL.CX_SQL_Info)
                    Dim answer As QueryAnswer = plugin.Update_Query(CX_DB, Request)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "MySql_Maria" 'mySql
                Using plugin As PluginMySQL = New PluginMySQL
                    Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(GuidCx)(1), PluginMySQL.CX_MySQL_Info)
                    Dim answer As QueryAnswer = plugin.Update_Query(CX_DB, Request)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "NIXXIS" 'NIXXIS
                Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(GuidCx)(1), PluginNIXXIS.CX_NIXXIS_Info)
        End Select

        Return "Plugin not supported"

    End Function

    ''' <summary>
    ''' Same gate, parameter checks and connection loading as SelectQuery. The Request text is
    ''' handed to Insert_Query of the SQL Server or MySQL plugin, and the answer is formatted the
    ''' same way.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function InsertQuery(ByVal From As String, ByVal GuidCx As String, ByVal Request As String, ByVal Guid_Company As String) As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        LOGGER.Debug("InsertQuery from : " + From + " - Cx :" + GuidCx + " - Request :" + Request)
        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        If String.IsNullOrEmpty(GuidCx) Or String.IsNullOrEmpty(GuidCx) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Request) Or String.IsNullOrEmpty(Request) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "Wrong parameters"
        End If

        'check if Cx is in memory
        Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
        ' A connection error is returned before any insert is attempted, so nothing reaches a
        ' plugin when the Cx cannot be loaded.
        If jsonResponse <> String.Empty Then
            Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
        End If

        Select Case Application(GuidCx)(0).ToString
            Case "SQL_Server" 'SQL Server
                Using plugin As PluginSQL = New PluginSQL
                    Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(GuidCx)(1), PluginSQL.CX_SQL_Info)
                    Dim answer As QueryAnswer = plugin.Insert_Query(CX_DB, Request)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "MySql_Maria" 'mySql
                Using plugin As PluginMySQL = New PluginMySQL
                    Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(GuidCx)(1), PluginMySQL.CX_MySQL_Info)
                    Dim answer As QueryAnswer = plugin.Insert_Query(CX_DB, Request)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "NIXXIS" 'NIXXIS
                Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(GuidCx)(1), PluginNIXXIS.CX_NIXXIS_Info)
        End Select

        Return "Plugin not supported"

    End Function

    ''' <summary>
    ''' Searches Table on connection GuidCx with the Search text, and checks Search instead of
    ''' Request for emptiness. The SQL Server and MySQL branches answer once. The "NIXXIS" branch
    ''' retries when the plugin reports Code_UserNoLongerLogged, dropping and rebuilding the cached
    ''' connection between attempts.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function SearchQuery(ByVal From As String, ByVal GuidCx As String, ByVal Table As String, ByVal Search As String, ByVal Guid_Company As String) As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        LOGGER.Debug("SearchQuery from : " + From + " - Cx :" + GuidCx + " - Search :" + Search)
        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        If String.IsNullOrEmpty(GuidCx) Or String.IsNullOrEmpty(GuidCx) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Search) Or String.IsNullOrEmpty(Search) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "Wrong parameters"
        End If

        'check if Cx is in memory
        Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
        If jsonResponse <> String.Empty Then
            Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
        End If

        Select Case Application(GuidCx)(0).ToString
            Case "SQL_Server" 'SQL Server
                Using plugin As PluginSQL = New PluginSQL
                    Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(GuidCx)(1), PluginSQL.CX_SQL_Info)
                    Dim answer As QueryAnswer = plugin.Search_Query(CX_DB, Table, Search)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "MySql_Maria" 'mySql
                Using plugin As PluginMySQL = New PluginMySQL
                    Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(GuidCx)(1), PluginMySQL.CX_MySQL_Info)
                    Dim answer As QueryAnswer = plugin.Search_Query(CX_DB, Table, Search)
                    If answer.ErrorCode = String.Empty Then
                        Return answer.JsonContent
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case "NIXXIS" 'NIXXIS
                Using plugin As PluginNIXXIS = New PluginNIXXIS
                    ' i = 0 To 3 allows up to four attempts. Only Code_UserNoLongerLogged leads to
                    ' another pass; success returns JsonContent at once, and any other error code
                    ' returns its message at once.
                    For i = 0 To 3
                        ' Read again from Application on every pass because the previous pass may
                        ' have replaced the entry after a logout.
                        Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(GuidCx)(1), PluginNIXXIS.CX_NIXXIS_Info)
                        Dim answer As QueryAnswer = plugin.Search_Query(CX_DB, Table, Search)
                        If answer.ErrorCode = String.Empty Then
                            Return answer.JsonContent
                        ElseIf answer.ErrorCode = Code_UserNoLongerLogged Then
                            ' Clearing the entry makes FillGuidCxInCaseOfNecessary fetch the
                            ' configuration and call InitCX again, so the next pass uses a freshly
                            ' initialized connection instead of the stale cached info.
                            Application(GuidCx) = Nothing
                            jsonResponse = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
                            ' If re-initialization fails, the method returns immediately with that
                            ' error instead of looping with no cached entry.
                            If jsonResponse <> String.Empty Then Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
                        Else
                            Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                        End If
                    Next
                    ' Reached only when all four passes got Code_UserNoLongerLogged and every
                    ' reload succeeded.
                    Return "failed after 3 tentatives."
                End Using

            Case Else
                ' Any plugin name other than the three handled above ends here, after the
                ' connection was loaded successfully.
                Return "Plugin not supported"
        End Select

    End Function

    ''' <summary>
    ''' Batch entry point. It parses up to four JSON request sets (WRITE, READ, READLIST,
    ''' READDATAGRID) into CX_REQUEST objects, runs them on their connections and returns one
    ''' ArrayList of strings. The list holds any parse errors first, then one line per request in
    ''' execution order: all writes, then reads, then lists, then datagrids. READ requests therefore
    ''' always run after every WRITE of the same call. KEY_INDEX is the key value for READ and
    ''' WRITE, PK is the JSON map of key column names, and KEY_PLUGIN is the record key passed to
    ''' the NIXXIS and COLLAB plugins.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function ReadWrite(ByVal READ As String, ByVal WRITE As String, ByVal READLIST As String, ByVal READDATAGRID As String, ByVal KEY_INDEX As String, ByVal KEY_PLUGIN As String, ByVal PK As String, ByVal Guid_Company As String, ByVal LOGOUTAGENT As Boolean, ByVal HISTO As String) As ArrayList

        ' answer doubles as the return value; even the session rejection is sent as a one-element
        ' list holding "@BACK@".
        Dim answer As ArrayList = New ArrayList
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        Dim CX As String

        Dim REQUESTS_READ As ArrayList = New ArrayList
        Dim REQUESTS_READLIST As ArrayList = New ArrayList
        Dim REQUESTS_READDATAGRID As ArrayList = New ArrayList
        Dim REQUESTS_WRITE As ArrayList = New ArrayList
        ' PARAMS receives a parser's two-element result: index 0 is a list of error strings and
        ' index 1 the list of CX_REQUEST objects.
        Dim PARAMS As ArrayList = New ArrayList

        ' The ?. operator keeps this line from throwing when Session("Travail") is Nothing;
        ' concatenating Nothing leaves just the prefix.
        LOGGER.Debug("Session :" + Session("Travail")?.ToString)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            answer.Add("@BACK@")
            Return answer
        End If

        LOGGER.Debug("ReadWrite Request : " + READ + " - Cx :" + WRITE + " - LOGOUTAGENT :" + LOGOUTAGENT.ToString)

        ' VB string comparison treats Nothing as equal to String.Empty, so a missing Guid_Company
        ' is rejected here too, before any parsing.
        If Guid_Company = String.Empty Then
            LOGGER.Error("Guid_Company not set in configuration file.")
            answer.Add("Guid_Company not set in configuration file.")
            Return answer
        End If

        'create a list of requests to execute (READ , WRITE, READLIST)
        If READ <> String.Empty Then

            ' READ uses the three-argument create_parameters, which needs KEY_INDEX and PK to
            ' build one key-filtered SELECT per table.
            PARAMS = create_parameters(READ, KEY_INDEX, PK)
            ' Parse errors are copied into answer first, so they always come before the execution
            ' results.
            For i = 0 To PARAMS(0).Count - 1
                answer.Add(PARAMS(0)(i))
            Next
            REQUESTS_READ = PARAMS(1)

        End If

        If WRITE <> String.Empty Then

            ' WRITE uses the three-argument create_parameters_write_type, which builds both an
            ' UPDATE text (Request) and an INSERT text (InsertRequest) for each table.
            PARAMS = create_parameters_write_type(WRITE, KEY_INDEX, PK)
            For i = 0 To PARAMS(0).Count - 1
                answer.Add(PARAMS(0)(i))
            Next
            REQUESTS_WRITE = PARAMS(1)

        End If

        If READLIST <> String.Empty Then

            ' READLIST uses the one-argument create_parameters, where each request carries its own
            ' Cx, Table and clause instead of relying on KEY_INDEX and PK.
            PARAMS = create_parameters(READLIST)
            For i = 0 To PARAMS(0).Count - 1
                answer.Add(PARAMS(0)(i))
            Next
            REQUESTS_READLIST = PARAMS(1)

        End If

        If READDATAGRID <> String.Empty Then

            ' READDATAGRID uses the one-argument create_parameters_write_type, which reads a
            ' "Columns" array instead of Where and From names.
            PARAMS = create_parameters_write_type(READDATAGRID)
            For i = 0 To PARAMS(0).Count - 1
                answer.Add(PARAMS(0)(i))
            Next
            REQUESTS_READDATAGRID = PARAMS(1)

        End If

        'execute the requests
        For i = 0 To REQUESTS_WRITE.Count - 1

            Dim REQUEST_TO_EXECUTE As CX_REQUEST = CType(REQUESTS_WRITE(i), CX_REQUEST)

            ' A request without a CX is skipped without an answer line. The key-based parsers
            ' leave CX unassigned when the table's key column is missing from PK, and they have
            ' already added an error line for that table.
            If REQUEST_TO_EXECUTE.CX Is Nothing Or REQUEST_TO_EXECUTE.CX = String.Empty Then Continue For
            CX = REQUEST_TO_EXECUTE.CX

            'check if Cx is in memory, if not, load it

            Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, CX)

            ' Each request loads or checks its own connection, so a connection failure adds one
            ' error line and the loop moves on to the next request.
            If jsonResponse = String.Empty Then

                ' The Try covers plugin execution only; an exception becomes an error line for
                ' this request and the batch continues.
                Try

                    Select Case Application(CX)(0).ToString
                        Case "SQL_Server" 'SQL Server

                            Using plugin As PluginSQL = New PluginSQL

                                Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(CX)(1), PluginSQL.CX_SQL_Info)
                                ' create_query hands the plugin a copy carrying both the UPDATE
                                ' text (Request) and the INSERT text (InsertRequest) built by the
                                ' write parser.
                                Dim res As QueryAnswer = plugin.Update_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If res.ErrorCode = String.Empty Then
                                    answer.Add("The record for Cx " + CX + " of table " + REQUEST_TO_EXECUTE.Table + " has been updated.")
                                ElseIf res.ErrorCode = Code_RecordAlreadyExisting Then
                                    answer.Add("An error occured : " + res.ErrorCode + ".The record already exists - " + res.JsonContent + " - " + RestoreTags(res.ErrorMessage) + ".")
                                Else
                                    answer.Add("An error occured : " + res.ErrorCode + ". - " + RestoreTags(res.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "MySql_Maria" 'mySql

                            Using plugin As PluginMySQL = New PluginMySQL

                                Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(CX)(1), PluginMySQL.CX_MySQL_Info)
                                Dim res As QueryAnswer = plugin.Update_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If res.ErrorCode = String.Empty Then
                                    answer.Add("The record for Cx " + CX + " of table " + REQUEST_TO_EXECUTE.Table + " has been updated.")
                                ElseIf res.ErrorCode = Code_RecordAlreadyExisting Then
                                    answer.Add("An error occured : " + res.ErrorCode + ".The record already exists - " + res.JsonContent + " - " + RestoreTags(res.ErrorMessage) + ".")
                                Else
                                    answer.Add("An error occured : " + res.ErrorCode + ". - " + RestoreTags(res.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "NIXXIS" 'NIXXIS

                            Using plugin As PluginNIXXIS = New PluginNIXXIS
                                ' updated records whether a final line was already added for this
                                ' request; if the loop ends without one, a single failure line is
                                ' added after it.
                                Dim updated As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(CX)(1), PluginNIXXIS.CX_NIXXIS_Info)
                                    ' This plugin is given KEY_PLUGIN as PK_value, so the
                                    ' KEY_INDEX value set by the parser is overwritten on the
                                    ' request before each attempt; create_query copies it at call
                                    ' time.
                                    REQUEST_TO_EXECUTE.PK_value = KEY_PLUGIN
                                    Dim res As QueryAnswer = plugin.Update_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                    If res.ErrorCode = String.Empty Then
                                        answer.Add("The record for Cx " + CX + " of table " + REQUEST_TO_EXECUTE.Table + " has been updated.")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UpdatedCxDoesNotExistAtNixxis Then
                                        answer.Add("An error occured : " + res.ErrorCode + ".Trying to update a record on a CX that does not exist - " + res.JsonContent + " - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + res.ErrorCode + ". - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    End If
                                Next
                                ' Also covers the exit after a failed rebuild, since updated stays
                                ' False then; j = 0 To 3 allows four attempts before falling
                                ' through here.
                                If Not updated Then answer.Add("failed after 3 tentatives.")
                            End Using

                        ' COLLAB passes KEY_PLUGIN as a separate argument instead of writing it
                        ' into PK_value. It treats Code_UpdateRequestError as a final answer that
                        ' includes JsonContent.
                        Case "COLLAB" 'COLLAB
                            Using plugin As PluginCollab = New PluginCollab
                                Dim updated As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginCollab.CX_Collab_Info = CType(Application(CX)(1), PluginCollab.CX_Collab_Info)
                                    Dim res As QueryAnswer = plugin.Update_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE), KEY_PLUGIN)
                                    If res.ErrorCode = String.Empty Then
                                        answer.Add("The record for Cx " + CX + " of table " + REQUEST_TO_EXECUTE.Table + " has been updated.")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UpdateRequestError Then
                                        answer.Add("An error occured : " + res.ErrorCode + ". - " + res.JsonContent + " - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + res.ErrorCode + ". - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    End If
                                Next
                                If Not updated Then answer.Add("failed after 3 tentatives.")
                            End Using

                        ' ICR follows the same retry rules as COLLAB, but Update_A_Record receives
                        ' only the connection info and the request copy, with no KEY_PLUGIN.
                        Case "ICR"
                            Using plugin As PluginICR = New PluginICR
                                Dim updated As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginICR.CX_ICR_Info = CType(Application(CX)(1), PluginICR.CX_ICR_Info)
                                    Dim res As QueryAnswer = plugin.Update_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                    If res.ErrorCode = String.Empty Then
                                        answer.Add("The record for Cx " + CX + " of table " + REQUEST_TO_EXECUTE.Table + " has been updated.")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UpdateRequestError Then
                                        answer.Add("An error occured : " + res.ErrorCode + ". - " + res.JsonContent + " - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    ElseIf res.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + res.ErrorCode + ". - " + RestoreTags(res.ErrorMessage) + ".")
                                        updated = True
                                        Exit For
                                    End If
                                Next
                                If Not updated Then answer.Add("failed after 3 tentatives.")
                            End Using
                    End Select

                Catch ex As Exception
                    LOGGER.Error("An error occured with plugin " + Application(CX)(0) + " - " + ex.Message, ex)
                    answer.Add("An error occured : " + RestoreTags(ex.Message) + ".")
                End Try

            Else
                LOGGER.Error("Failed to initialize Cx " + CX + ".")
                ' The text returned by FillGuidCxInCaseOfNecessary is included, so the caller sees
                ' why the connection could not be loaded.
                answer.Add("Failed to initialize Cx. Answer from server : " + RestoreTags(jsonResponse) + ".")
            End If

        Next

        ' READ requests carry KEY_INDEX as PK_value from the parser and run only after the whole
        ' WRITE loop has finished.
        For i = 0 To REQUESTS_READ.Count - 1

            Dim REQUEST_TO_EXECUTE As CX_REQUEST = CType(REQUESTS_READ(i), CX_REQUEST)

            If REQUEST_TO_EXECUTE.CX Is Nothing Or REQUEST_TO_EXECUTE.CX = String.Empty Then Continue For
            CX = REQUEST_TO_EXECUTE.CX

            'check if Cx is in memory, if not, load it

            Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, CX)

            If jsonResponse = String.Empty Then

                Try
                    ' Unlike the other loops, the plugin name is trimmed before matching, so
                    ' trailing spaces in element 0 do not prevent a match here.
                    Select Case Application(CX)(0).Trim
                        Case "SQL_Server" 'SQL Server

                            Using plugin As PluginSQL = New PluginSQL

                                Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(CX)(1), PluginSQL.CX_SQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    ' Success lines embed the plugin's JsonContent inside fixed
                                    ' text; the JSON sits between " - answer : " and the final
                                    ' period.
                                    answer.Add("Cx " + CX + " - query " + REQUEST_TO_EXECUTE.Table + " - answer : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "MySql_Maria" 'mySql

                            Using plugin As PluginMySQL = New PluginMySQL

                                Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(CX)(1), PluginMySQL.CX_MySQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    answer.Add("Cx " + CX + " - query " + REQUEST_TO_EXECUTE.Table + " - answer : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "NIXXIS" 'NIXXIS
                            Using plugin As PluginNIXXIS = New PluginNIXXIS
                                Dim answered As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(CX)(1), PluginNIXXIS.CX_NIXXIS_Info)
                                    ' The same KEY_PLUGIN substitution as for writes applies. A
                                    ' read is retried only on Code_UserNoLongerLogged; any other
                                    ' error is final.
                                    REQUEST_TO_EXECUTE.PK_value = KEY_PLUGIN
                                    Dim answerQuery As QueryAnswer = plugin.Select_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                    If answerQuery.ErrorCode = String.Empty Then
                                        answer.Add("Cx " + CX + " - query " + REQUEST_TO_EXECUTE.Table + " - answer : " + answerQuery.JsonContent + ".")
                                        answered = True
                                        Exit For
                                    ElseIf answerQuery.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                        answered = True
                                        Exit For
                                    End If
                                Next

                                ' Added when no pass produced a line, meaning four
                                ' Code_UserNoLongerLogged answers in a row or a failed rebuild.
                                If Not answered Then answer.Add("Read failed after 3 tentatives.")

                            End Using


                        Case "COLLAB" 'COLLAB
                            Using plugin As PluginCollab = New PluginCollab
                                Dim answered As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginCollab.CX_Collab_Info = CType(Application(CX)(1), PluginCollab.CX_Collab_Info)
                                    ' COLLAB reads pass KEY_PLUGIN as an argument, like COLLAB
                                    ' writes, and leave PK_value as the parser set it.
                                    Dim answerQuery As QueryAnswer = plugin.Select_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE), KEY_PLUGIN)
                                    If answerQuery.ErrorCode = String.Empty Then
                                        answer.Add("Cx " + CX + " - query " + REQUEST_TO_EXECUTE.Table + " - answer : " + answerQuery.JsonContent + ".")
                                        answered = True
                                        Exit For
                                    ElseIf answerQuery.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                        answered = True
                                        Exit For
                                    End If
                                Next

                                If Not answered Then answer.Add("Read failed after 3 tentatives.")

                            End Using

                        Case "ICR"
                            Using plugin As PluginICR = New PluginICR
                                Dim answered As Boolean = False
                                For j = 0 To 3
                                    Dim CX_DB As PluginICR.CX_ICR_Info = CType(Application(CX)(1), PluginICR.CX_ICR_Info)
                                    ' ICR reads get the request copy only; the retry and logout
                                    ' rules match the other plugin loops.
                                    Dim answerQuery As QueryAnswer = plugin.Select_A_Record(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                    If answerQuery.ErrorCode = String.Empty Then
                                        answer.Add("Cx " + CX + " - query " + REQUEST_TO_EXECUTE.Table + " - answer : " + answerQuery.JsonContent + ".")
                                        answered = True
                                        Exit For
                                    ElseIf answerQuery.ErrorCode = Code_UserNoLongerLogged Then
                                        Application(CX) = Nothing
                                        If FillGuidCxInCaseOfNecessary(Guid_Company, CX) <> String.Empty Then Exit For
                                    Else
                                        answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                        answered = True
                                        Exit For
                                    End If
                                Next

                                If Not answered Then answer.Add("Read failed after 3 tentatives.")

                            End Using

                    End Select
                Catch ex As Exception
                    LOGGER.Error("An error occured with plugin " + Application(CX)(0) + " - " + ex.Message, ex)
                    answer.Add("An error occured : " + RestoreTags(ex.Message) + ".")
                End Try

            Else
                LOGGER.Error("Failed to initialize Cx " + CX + ".")
                answer.Add("Failed to initialize Cx. Answer from server : " + RestoreTags(jsonResponse) + ".")
            End If

        Next

        ' READLIST requests are answered through Select_List_Records by the SQL Server and MySQL
        ' plugins.
        For i = 0 To REQUESTS_READLIST.Count - 1

            Dim REQUEST_TO_EXECUTE As CX_REQUEST = CType(REQUESTS_READLIST(i), CX_REQUEST)

            If REQUEST_TO_EXECUTE.CX Is Nothing Or REQUEST_TO_EXECUTE.CX = String.Empty Then Continue For
            CX = REQUEST_TO_EXECUTE.CX

            'check if Cx is in memory, if not, load it

            Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, CX)

            If jsonResponse = String.Empty Then
                Try
                    Select Case Application(CX)(0).ToString
                        Case "SQL_Server" 'SQL Server

                            Using plugin As PluginSQL = New PluginSQL

                                Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(CX)(1), PluginSQL.CX_SQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_List_Records(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    ' Here PK holds the request's outer JSON key, set by the
                                    ' one-argument parser, so the success line names the request
                                    ' by that key rather than by a key column.
                                    answer.Add("This query for Cx " + REQUEST_TO_EXECUTE.PK + " - " + REQUEST_TO_EXECUTE.Table + " - returns : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "MySql_Maria" 'mySql

                            Using plugin As PluginMySQL = New PluginMySQL

                                Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(CX)(1), PluginMySQL.CX_MySQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_List_Records(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    answer.Add("This query for Cx " + REQUEST_TO_EXECUTE.PK + " - " + REQUEST_TO_EXECUTE.Table + " - returns : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "NIXXIS" 'NIXXIS
                            Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(CX)(1), PluginNIXXIS.CX_NIXXIS_Info)

                        Case "ICR"
                            Dim CX_DB As PluginICR.CX_ICR_Info = CType(Application(CX)(1), PluginICR.CX_ICR_Info)

                    End Select
                Catch ex As Exception
                    LOGGER.Error("An error occured with plugin " + Application(CX)(0) + " - " + ex.Message, ex)
                    answer.Add("An error occured : " + RestoreTags(ex.Message) + ".")
                End Try

            Else
                LOGGER.Error("Failed to initialize Cx " + CX + ".")
                answer.Add("Failed to initialize Cx. Answer from server : " + RestoreTags(jsonResponse) + ".")
            End If

        Next

        ' READDATAGRID requests go to Select_Datagrid_Records; their success line has the same
        ' shape as a READLIST line.
        For i = 0 To REQUESTS_READDATAGRID.Count - 1

            Dim REQUEST_TO_EXECUTE As CX_REQUEST = CType(REQUESTS_READDATAGRID(i), CX_REQUEST)

            If REQUEST_TO_EXECUTE.CX Is Nothing Or REQUEST_TO_EXECUTE.CX = String.Empty Then Continue For
            CX = REQUEST_TO_EXECUTE.CX

            'check if Cx is in memory, if not, load it

            Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, CX)

            If jsonResponse = String.Empty Then
                Try
                    Select Case Application(CX)(0).ToString
                        Case "SQL_Server" 'SQL Server

                            Using plugin As PluginSQL = New PluginSQL

                                Dim CX_DB As PluginSQL.CX_SQL_Info = CType(Application(CX)(1), PluginSQL.CX_SQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_Datagrid_Records(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    answer.Add("This query for Cx " + REQUEST_TO_EXECUTE.PK + " - " + REQUEST_TO_EXECUTE.Table + " - returns : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "MySql_Maria" 'mySql

                            Using plugin As PluginMySQL = New PluginMySQL

                                Dim CX_DB As PluginMySQL.CX_MySQL_Info = CType(Application(CX)(1), PluginMySQL.CX_MySQL_Info)
                                Dim answerQuery As QueryAnswer = plugin.Select_Datagrid_Records(CX_DB, create_query(REQUEST_TO_EXECUTE))
                                If answerQuery.ErrorCode = String.Empty Then
                                    answer.Add("This query for Cx " + REQUEST_TO_EXECUTE.PK + " - " + REQUEST_TO_EXECUTE.Table + " - returns : " + answerQuery.JsonContent + ".")
                                Else
                                    answer.Add("An error occured : " + answerQuery.ErrorCode + " - " + RestoreTags(answerQuery.ErrorMessage) + ".")
                                End If
                            End Using

                        Case "NIXXIS" 'NIXXIS
                            Dim CX_DB As PluginNIXXIS.CX_NIXXIS_Info = CType(Application(CX)(1), PluginNIXXIS.CX_NIXXIS_Info)

                    End Select
                Catch ex As Exception
                    LOGGER.Error("An error occured with plugin " + Application(CX)(0) + " - " + ex.Message, ex)
                    answer.Add("An error occured : " + RestoreTags(ex.Message) + ".")
                End Try

            Else
                LOGGER.Error("Failed to initialize Cx " + CX + ".")
                answer.Add("Failed to initialize Cx " + RestoreTags(jsonResponse) + ".")
            End If

        Next

        'if LOGOUTAGENT then wait x seconds and delete session to disconnect user agent
        'problem with OUTBOUND PUSH agent : it browses page several times and often close the page without the calling function to end
        If LOGOUTAGENT Then askServerToDisconnectUserInAFewSeconds(5, HISTO)

        'log answer
        For i = 0 To answer.Count - 1
            ' Every answer line is logged at Info level before the method returns, including error
            ' lines and the raw JSON returned by reads.
            LOGGER.Info("Answer" + i.ToString + " : " + answer(i))
        Next

        Return answer

    End Function

    ''' <summary>
    ''' Turns READ JSON shaped {Cx: {Table: {Column: any, ...}}} into one CX_REQUEST per table; only
    ''' the column names are used. For {"c1":{"T":{"A":1,"B":2}}}, PK {"c1":{"T":"Id"}} and
    ''' KEY_INDEX "7", Request becomes "SELECT " + Limit_Open_Tag+"A"+Limit_Close_Tag + "," + the
    ''' same for B + " from T where -  into Id VALUES - '" + clean_value("7") + "'". Returns {error
    ''' strings, requests}.
    ''' </summary>
    Private Function create_parameters(ByVal Request As String, ByVal KEY_INDEX As String, ByVal PK As String) As ArrayList

        Dim answer As ArrayList = New ArrayList
        Dim ParsedArray As ArrayList = New ArrayList
        Dim REQUESTS_LIST As ArrayList = New ArrayList
        Dim REQUEST_TO_EXECUTE As CX_REQUEST
        Dim pk_value As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")

        Try

            Dim jo As JObject = JObject.Parse(Request)

            Dim children As List(Of JToken) = jo.Children.ToList

            For Each property_To_read As JProperty In children

                property_To_read.CreateReader()

                Dim CX As String = property_To_read.Name

                'parse each row in the request array
                Dim innerJArray As JObject = JObject.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                For Each value_property As JProperty In innerChildren

                    'variables initialization
                    Dim query As String = "SELECT "

                    value_property.CreateReader()

                    Dim TableName As String = value_property.Name
                    REQUEST_TO_EXECUTE = New CX_REQUEST

                    'get all values 
                    Dim rowJarray As JObject = JObject.Parse(value_property.Value.ToString)
                    Dim rowchildren As List(Of JToken) = rowJarray.Children.ToList

                    ' A table with no columns yields neither a request nor an error line.
                    If rowchildren.Count > 0 Then

                        For Each item As JProperty In rowchildren
                            item.CreateReader()
                            Dim NewCol = New COLUMN_DESCRI
                            NewCol.ColumnName = item.Name.ToString
                            REQUEST_TO_EXECUTE.Add_Column(NewCol)
                            query = query + Limit_Open_Tag + item.Name.ToString + Limit_Close_Tag + ","
                        Next
                        ' Removes the trailing comma left by the loop; rowchildren.Count > 0
                        ' guarantees at least one column was appended.
                        query = query.Substring(0, query.Length - 1)
                        query = query + " from " + TableName + " where - "

                        ' GetPK receives (PK, CX, TableName): it matches CX against PK's top-level
                        ' names and TableName inside that entry, so PK must be shaped {Cx: {Table:
                        ' keyColumn}}.
                        pk_value = GetPK(PK, CX, TableName)
                        If pk_value <> String.Empty Then
                            ' KEY_INDEX passes through clean_value before being quoted into the
                            ' text, while PK_value below keeps the raw KEY_INDEX.
                            query = query + " into " + pk_value + " VALUES - '" + clean_value(KEY_INDEX) + "'"
                            REQUEST_TO_EXECUTE.Table = TableName
                            REQUEST_TO_EXECUTE.CX = CX
                            REQUEST_TO_EXECUTE.PK = pk_value
                            REQUEST_TO_EXECUTE.PK_value = KEY_INDEX
                            ' Every parser sets QUERY to the literal "not set"; the built text
                            ' goes into Request.
                            REQUEST_TO_EXECUTE.QUERY = "not set"
                            REQUEST_TO_EXECUTE.Request = query
                        Else
                            ParsedArray.Add("'Error' can't find the value of the PK for " + TableName + ".")
                        End If

                        ' The request is added even when the key lookup failed; with CX never
                        ' assigned, ReadWrite later skips it.
                        REQUESTS_LIST.Add(REQUEST_TO_EXECUTE)

                    End If

                Next

            Next

        Catch ex As Exception
            ' A parse failure stops the whole set. Requests built before the failing property are
            ' still returned next to the error line. Limit tags in the exception message are
            ' replaced by < and >.
            LOGGER.Error("Error trying to parse JSON request : " + ex.Message, ex)
            ParsedArray.Add("Error trying to parse JSON request - " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + ".")
        End Try

        answer.Add(ParsedArray)

        answer.Add(REQUESTS_LIST)

        Return answer

    End Function

    ''' <summary>
    ''' Builds list queries from {key: {"Cx", "Table", "Where", "From", "Fields",
    ''' "WhereNoConverted"}}; property names are matched case-sensitively and others are ignored.
    ''' Each outer key yields exactly one request whose PK holds that key. Where and From are column
    ''' names: with WhereNoConverted "Table", Where "Id", From "Label", Table "T" and empty Fields,
    ''' Request is "SELECT Id, Label from T where - " and the columns are Id then Label.
    ''' </summary>
    Private Function create_parameters(ByVal Request As String) As ArrayList

        Dim answer As ArrayList = New ArrayList
        Dim ParsedArray As ArrayList = New ArrayList
        Dim REQUESTS_LIST As ArrayList = New ArrayList
        Dim REQUEST_TO_EXECUTE As CX_REQUEST
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")

        Try

            Dim jo As JObject = JObject.Parse(Request)

            Dim children As List(Of JToken) = jo.Children.ToList

            For Each property_To_read As JProperty In children

                property_To_read.CreateReader()

                Dim CX As String = property_To_read.Name
                Dim Where_Value As String = String.Empty
                Dim From_Value As String = String.Empty
                Dim Fields As String = String.Empty
                Dim WhereNoConverted As String = String.Empty

                'parse each row in the request array
                Dim innerJArray As JObject = JObject.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                ' One request per outer key; a Cx or Table missing from the JSON is simply never
                ' assigned on it.
                REQUEST_TO_EXECUTE = New CX_REQUEST()

                REQUEST_TO_EXECUTE.PK = CX

                For Each innerValue_property As JProperty In innerChildren

                    innerValue_property.CreateReader()

                    Dim name As String = innerValue_property.Name

                    If name = "Cx" Then

                        REQUEST_TO_EXECUTE.CX = innerValue_property.Value.ToString

                    ElseIf name = "Table" Then

                        REQUEST_TO_EXECUTE.Table = innerValue_property.Value.ToString

                    ElseIf name = "Where" Then

                        Where_Value = innerValue_property.Value.ToString

                    ElseIf name = "From" Then

                        From_Value = innerValue_property.Value.ToString

                    ElseIf name = "Fields" Then

                        Fields = innerValue_property.Value.ToString

                    ElseIf name = "WhereNoConverted" Then

                        WhereNoConverted = innerValue_property.Value.ToString

                    End If

                Next

                ' Only the exact text "Table" selects the generated SELECT. Any other value,
                ' including empty, makes Fields the whole Request after tag replacement.
                If WhereNoConverted = "Table" Then

                    If Fields = String.Empty Then
                        REQUEST_TO_EXECUTE.Request = "SELECT " + Where_Value + ", " + From_Value + " from " + REQUEST_TO_EXECUTE.Table + " where - "
                    Else
                        ' Fields is appended as the filter and also stored alone in CLAUSE, in
                        ' both places with Limit_Open_Tag and Limit_Close_Tag replaced by
                        ' CONCATENATION.
                        REQUEST_TO_EXECUTE.Request = "SELECT " + Where_Value + ", " + From_Value + " from " + REQUEST_TO_EXECUTE.Table + " where - " + Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                        REQUEST_TO_EXECUTE.CLAUSE = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                    End If

                    Dim Col = New COLUMN_DESCRI
                    Col.ColumnName = Where_Value
                    REQUEST_TO_EXECUTE.Add_Column(Col)

                    Col = New COLUMN_DESCRI
                    Col.ColumnName = From_Value
                    REQUEST_TO_EXECUTE.Add_Column(Col)

                Else

                    ' Without "Table", Request and CLAUSE hold the same converted Fields text, so
                    ' the plugin receives the caller's clause as the whole query text.
                    REQUEST_TO_EXECUTE.Request = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                    REQUEST_TO_EXECUTE.CLAUSE = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)

                End If

                REQUEST_TO_EXECUTE.QUERY = "not set"


                REQUESTS_LIST.Add(REQUEST_TO_EXECUTE)

            Next

        Catch ex As Exception
            LOGGER.Error("Error trying to parse JSON request : " + ex.Message, ex)
            ParsedArray.Add("Error trying to parse JSON request - " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + ".")
        End Try

        answer.Add(ParsedArray)

        answer.Add(REQUESTS_LIST)

        Return answer

    End Function

    ''' <summary>
    ''' Parser used for READDATAGRID. It has the same outer shape as the one-argument
    ''' create_parameters, but the columns come from a "Columns" JSON array. For Columns ["A","B"],
    ''' Table "T", WhereNoConverted "Table" and empty Fields, Request is "SELECT " +
    ''' Limit_Open_Tag+"A"+Limit_Close_Tag + "," + Limit_Open_Tag+"B"+Limit_Close_Tag + " from T
    ''' where - ". The result is {error strings, requests}.
    ''' </summary>
    Private Function create_parameters_write_type(ByVal Request As String) As ArrayList

        Dim answer As ArrayList = New ArrayList
        Dim ParsedArray As ArrayList = New ArrayList
        Dim REQUESTS_LIST As ArrayList = New ArrayList
        Dim REQUEST_TO_EXECUTE As CX_REQUEST
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")

        Try

            Dim jo As JObject = JObject.Parse(Request)

            Dim children As List(Of JToken) = jo.Children.ToList

            For Each property_To_read As JProperty In children

                property_To_read.CreateReader()

                Dim CX As String = property_To_read.Name
                Dim Fields As String = String.Empty
                Dim WhereNoConverted As String = String.Empty
                Dim Columns As String = String.Empty

                'parse each row in the request array
                Dim innerJArray As JObject = JObject.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                REQUEST_TO_EXECUTE = New CX_REQUEST()

                REQUEST_TO_EXECUTE.PK = CX

                For Each innerValue_property As JProperty In innerChildren

                    innerValue_property.CreateReader()

                    Dim name As String = innerValue_property.Name

                    If name = "Cx" Then

                        REQUEST_TO_EXECUTE.CX = innerValue_property.Value.ToString

                    ElseIf name = "Table" Then

                        REQUEST_TO_EXECUTE.Table = innerValue_property.Value.ToString

                    ElseIf name = "Columns" Then

                        ' The Columns value is re-serialized and parsed as a JArray, so it must be
                        ' a JSON array; each element's text becomes one column name, in array
                        ' order.
                        Dim chi As List(Of JToken) = JArray.Parse(innerValue_property.Value.ToString).Children.ToList
                        ' An empty array adds no columns and leaves Columns as String.Empty.
                        If (chi.Count > 0) Then
                            For Each item As JToken In chi
                                Columns = Columns + Limit_Open_Tag + item.ToString + Limit_Close_Tag + ","
                                Dim Col = New COLUMN_DESCRI
                                Col.ColumnName = item.ToString
                                REQUEST_TO_EXECUTE.Add_Column(Col)
                            Next
                            Columns = Columns.Substring(0, Columns.Length - 1)
                        End If

                    ElseIf name = "Fields" Then

                        Fields = innerValue_property.Value.ToString

                    ElseIf name = "WhereNoConverted" Then

                        WhereNoConverted = innerValue_property.Value.ToString

                    End If

                Next

                If WhereNoConverted = "Table" Then

                    If Fields = String.Empty Then
                        REQUEST_TO_EXECUTE.Request = "SELECT " + Columns + " from " + REQUEST_TO_EXECUTE.Table + " where - "
                    Else
                        REQUEST_TO_EXECUTE.Request = "SELECT " + Columns + " from " + REQUEST_TO_EXECUTE.Table + " where - " + Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                        REQUEST_TO_EXECUTE.CLAUSE = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                    End If

                Else

                    ' Without "Table", the converted Fields text becomes both Request and CLAUSE,
                    ' as in the list parser.
                    REQUEST_TO_EXECUTE.Request = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)
                    REQUEST_TO_EXECUTE.CLAUSE = Replace(Replace(Fields, Limit_Open_Tag, CONCATENATION), Limit_Close_Tag, CONCATENATION)

                End If

                REQUEST_TO_EXECUTE.QUERY = "not set"


                REQUESTS_LIST.Add(REQUEST_TO_EXECUTE)


            Next
        Catch ex As Exception
            ' Requests built before the failing property are kept and returned beside the error
            ' line.
            LOGGER.Error("Error trying to parse JSON request : " + ex.Message, ex)
            ParsedArray.Add("Error trying to parse JSON request - " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + ".")
        End Try

        answer.Add(ParsedArray)

        answer.Add(REQUESTS_LIST)

        Return answer

    End Function

    ''' <summary>
    ''' Turns WRITE JSON {Cx: {Table: {Column: value}}} into one CX_REQUEST per table. Each request
    ''' carries an UPDATE text (Request) and an INSERT text (InsertRequest), plus every column with
    ''' its raw value. The key column comes from PK through GetPK and the key value from KEY_INDEX.
    ''' Tables whose key column is not found get an error line and no query texts.
    ''' </summary>
    Private Function create_parameters_write_type(ByVal Request As String, ByVal KEY_INDEX As String, ByVal PK As String) As ArrayList

        Dim answer As ArrayList = New ArrayList
        Dim ParsedArray As ArrayList = New ArrayList
        Dim REQUESTS_LIST As ArrayList = New ArrayList
        Dim REQUEST_TO_EXECUTE As CX_REQUEST
        Dim pk_value As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")


        Try
            Dim jo As JObject = JObject.Parse(Request)

            Dim children As List(Of JToken) = jo.Children.ToList

            For Each property_To_read As JProperty In children

                property_To_read.CreateReader()

                Dim CX As String = property_To_read.Name

                'parse each row in the request array
                Dim innerJArray As JObject = JObject.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                For Each value_property As JProperty In innerChildren

                    Dim updateQuery As String = "UPDATE -"
                    Dim insertQuery As String = "INSERT INTO -"

                    value_property.CreateReader()

                    Dim TableName As String = value_property.Name
                    REQUEST_TO_EXECUTE = New CX_REQUEST()

                    updateQuery = updateQuery + " " + TableName + " SET "
                    insertQuery = insertQuery + " " + TableName + " "
                    Dim fields As String = String.Empty
                    Dim values As String = String.Empty

                    'get all values 
                    Dim rowJarray As JObject = JObject.Parse(value_property.Value.ToString)
                    Dim rowchildren As List(Of JToken) = rowJarray.Children.ToList

                    If rowchildren.Count > 0 Then

                        For Each item As JProperty In rowchildren
                            item.CreateReader()
                            Dim Col = New COLUMN_DESCRI
                            Col.ColumnName = item.Name.ToString
                            ' ColumnValue keeps the raw JSON value, before the quoting rules below
                            ' are applied.
                            Col.ColumnValue = item.Value.ToString
                            REQUEST_TO_EXECUTE.Add_Column(Col)

                            Dim value As String = item.Value.ToString
                            ' Quoting rules. A value of three or more characters wrapped in single
                            ' quotes has its inside passed through clean_value and is quoted
                            ' again: "'x'" becomes "'" + clean_value("x") + "'". The value "''"
                            ' stays as it is, and an empty value becomes "''". A one-character or
                            ' unquoted value, such as 5, is used verbatim.
                            If value.Length >= 2 Then
                                If value.Substring(0, 1) = "'" And value.Substring(value.Length - 1, 1) = "'" Then
                                    If value.Length > 2 Then
                                        value = "'" + clean_value(value.Substring(1, value.Length - 2)) + "'"
                                    End If
                                End If
                            ElseIf value.Length = 0 Then
                                value = "''"
                            End If

                            ' Each column adds Limit_Open_Tag+name+Limit_Close_Tag, a comma, the
                            ' value and "||". For A='x' then B=5 the text grows to "UPDATE - T SET
                            ' …A…,'x'||…B…,5||".
                            updateQuery = updateQuery + Limit_Open_Tag + item.Name.ToString + Limit_Close_Tag + "," + value + "||"
                            fields = fields + Limit_Open_Tag + item.Name.ToString + Limit_Close_Tag + ","
                            values = values + value + ","
                        Next

                        ' Cutting one character leaves the UPDATE text ending in a single "|"
                        ' (…,5|), while fields and values just lose their trailing comma.
                        updateQuery = updateQuery.Substring(0, updateQuery.Length - 1)
                        fields = fields.Substring(0, fields.Length - 1)
                        values = values.Substring(0, values.Length - 1)

                        ' Same lookup as in the read parser: PK must map the Cx name to {Table:
                        ' keyColumn}.
                        pk_value = GetPK(PK, CX, TableName)
                        If pk_value <> String.Empty Then
                            ' The UPDATE text ends with the key column and the cleaned KEY_INDEX
                            ' in quotes, e.g. " into Id VALUES - '" + clean_value("9") + "'".
                            updateQuery = updateQuery + " into " + pk_value + " VALUES - '" + clean_value(KEY_INDEX) + "'"
                            REQUEST_TO_EXECUTE.Table = TableName
                            REQUEST_TO_EXECUTE.CX = CX
                            REQUEST_TO_EXECUTE.PK = pk_value
                            REQUEST_TO_EXECUTE.PK_value = KEY_INDEX
                            REQUEST_TO_EXECUTE.QUERY = "not set"
                            REQUEST_TO_EXECUTE.Request = updateQuery

                            'for insert
                            If KEY_INDEX <> String.Empty And pk_value <> String.Empty Then
                                ' The key column and value lead the INSERT lists only when
                                ' KEY_INDEX is non-empty. KEY_INDEX is placed without quotes or
                                ' clean_value: fields "…Id…,…A…,…B…" and values "9,'x',5" give
                                ' "INSERT INTO - T  (…) VALUES (9,'x',5)".
                                fields = Limit_Open_Tag + pk_value + Limit_Close_Tag + "," + fields
                                values = KEY_INDEX + "," + values
                            End If
                            insertQuery = insertQuery + " (" + fields + ") VALUES (" + values + ")"
                            REQUEST_TO_EXECUTE.InsertRequest = insertQuery
                        Else
                            ' No query text is built for this table; the request still goes into
                            ' the list without a CX, so ReadWrite skips it.
                            ParsedArray.Add("'Error' can't find the value of the PK for " + TableName + ".")
                        End If

                        REQUESTS_LIST.Add(REQUEST_TO_EXECUTE)

                    End If

                Next

            Next
        Catch ex As Exception
            LOGGER.Error("Error trying to parse JSON request : " + ex.Message, ex)
            ParsedArray.Add("Error trying to parse JSON request - " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + ".")
        End Try

        answer.Add(ParsedArray)

        answer.Add(REQUESTS_LIST)

        Return answer

    End Function

    ''' <summary>
    ''' Copies a CX_REQUEST field by field into a new evveLix.CX_REQUEST, with a new
    ''' evveLix.COLUMN_DESCRI for each column. ReadWrite calls it right before each plugin call, so
    ''' a PK_value changed on the request just before, as with KEY_PLUGIN, is what the plugin
    ''' receives.
    ''' </summary>
    Private Function create_query(ByVal REQUEST As CX_REQUEST) As evveLix.CX_REQUEST

        Dim CX_REQUEST_REQUEST As evveLix.CX_REQUEST = New evveLix.CX_REQUEST
        CX_REQUEST_REQUEST.CLAUSE = REQUEST.CLAUSE
        CX_REQUEST_REQUEST.CX = REQUEST.CX
        CX_REQUEST_REQUEST.InsertRequest = REQUEST.InsertRequest
        CX_REQUEST_REQUEST.PK = REQUEST.PK
        CX_REQUEST_REQUEST.PK_value = REQUEST.PK_value
        CX_REQUEST_REQUEST.QUERY = REQUEST.QUERY
        CX_REQUEST_REQUEST.Request = REQUEST.Request
        CX_REQUEST_REQUEST.Table = REQUEST.Table

        ' Columns are copied in DB_Columns enumeration order, and both name and value are kept.
        For Each col As COLUMN_DESCRI In REQUEST.DB_Columns

            Dim col1 As evveLix.COLUMN_DESCRI = New evveLix.COLUMN_DESCRI

            col1.ColumnName = col.ColumnName
            col1.ColumnValue = col.ColumnValue

            CX_REQUEST_REQUEST.Add_Column(col1)

        Next

        Return CX_REQUEST_REQUEST

    End Function

    <WebMethod(EnableSession:=True)>
    Public Function Call_WS_On_Server(ByVal WS_Url As String, ByVal WS_Method As String, ByVal WS_Params As String) As QueryAnswer

        Dim answer As evveLix.QueryAnswer = New evveLix.QueryAnswer

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            answer.ErrorCode = "@BACK@"
            Return answer
        End If

        ' WebRequest.Create picks the request class from the URL scheme; the cast to
        ' HttpWebRequest below requires an http or https URL.
        Dim request As Net.WebRequest = Net.WebRequest.Create(WS_Url + "/" + WS_Method)
        ' Set the Method property of the request to POST.
        request.Method = "POST"

        ' Set the ContentType property of the WebRequest.
        request.ContentType = "application/json-patch+json"

        Dim httpRequest As HttpWebRequest = CType(request, HttpWebRequest)

        ' Create POST data and convert it to a byte array.
        Dim postData As String = WS_Params
        ' ContentLength must be the byte count rather than the character count, which
        ' UTF8.GetBytes provides; "é" counts as 2 bytes.
        Dim byteArray As Byte() = UTF8.GetBytes(postData)

        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = byteArray.Length

        ' Get the request stream.
        Dim dataStream As IO.Stream = request.GetRequestStream()

        ' Write the data to the request stream.
        dataStream.Write(byteArray, 0, byteArray.Length)

        ' Close the Stream object.
        dataStream.Close()

        ' Get the response.
        Dim response As Net.HttpWebResponse = Nothing

        Try
            ' GetResponse throws WebException for HTTP error statuses as well as for network
            ' failures, so both reach the Catch.
            response = CType(httpRequest.GetResponse(), HttpWebResponse)
        Catch ex As Net.WebException
            ' This exception will be raised if the server didn't return 200 - OK
            ' Retrieve more information about the error
            Dim errorResponse As Net.HttpWebResponse = CType(ex.Response, HttpWebResponse)

            ' When the server answered, ErrorCode is the status code converted to a string and the
            ' message adds the status description.
            If errorResponse IsNot Nothing AndAlso errorResponse.StatusCode <> Net.HttpStatusCode.OK Then
                answer.JsonContent = "{}"
                answer.ErrorCode = CType(errorResponse.StatusCode, String)
                answer.ErrorMessage = "Error code " + answer.ErrorCode + " - " + errorResponse.StatusDescription
                Return answer
            End If
            ' Without a response (name resolution, timeout, refused connection), ErrorCode holds
            ' the WebExceptionStatus name, e.g. "Timeout", and the message holds the exception
            ' text.
            answer.JsonContent = "{}"
            answer.ErrorCode = ex.Status.ToString
            answer.ErrorMessage = "Error code " + answer.ErrorCode + " - " + ex.Message
            Return answer
        End Try

        ' Reached only when GetResponse did not throw. A success status other than 200, such as
        ' 201, is reported as an error here.
        If response.StatusCode = Net.HttpStatusCode.OK Then

            ' Get the stream containing content returned by the server.
            Dim dataStreamResponse As IO.Stream = response.GetResponseStream()

            ' Open the stream using a StreamReader for easy access.
            Dim reader As IO.StreamReader = New IO.StreamReader(dataStreamResponse)

            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd()

            ' Display the content.
            answer.JsonContent = responseFromServer

            ' Clean up the streams.
            reader.Close()
            dataStreamResponse.Close()
        Else
            answer.JsonContent = "{}"
            answer.ErrorCode = "An error occurred - Status Code is : " + response.StatusCode.ToString
            answer.ErrorMessage = "Error code " + answer.ErrorCode + " - " + response.StatusDescription
        End If

        ' The response is closed on both branches before returning.
        response.Close()

        Return answer

    End Function

    ''' <summary>
    ''' Form-posts grant_type, client_id, client_secret, scope, tenant, username and password to the
    ''' "token" resource of collab_API_Url through RestSharp, with a 5000 ms timeout. The body is
    ''' returned whatever the HTTP status, and an empty body yields String.Empty. The method is
    ''' declared without EnableSession and has no session gate, like the COLLAB helpers that follow.
    ''' </summary>
    <WebMethod()>
    Public Function Get_COLLAB_Token(ByVal collab_API_Url As String, ByVal collab_client_id As String, ByVal collab_client_secret As String, ByVal collab_scope As String, ByVal collab_tenant As String, ByVal collab_grant_type As String, ByVal collab_username As String, ByVal collab_password As String) As String
        Dim answer As String = String.Empty


        Try

            Dim client As New RestClient(collab_API_Url)

            Dim request As RestRequest = New RestRequest("token", Method.POST)
            request.Timeout = 5000
            request.AddHeader("cache-control", "no-cache")
            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddParameter("grant_type", collab_grant_type)
            request.AddParameter("client_id", collab_client_id)
            request.AddParameter("client_secret", collab_client_secret)
            request.AddParameter("scope", collab_scope)
            request.AddParameter("tenant", collab_tenant)
            request.AddParameter("username", collab_username)
            request.AddParameter("password", collab_password)

            ' RestSharp's Execute reports HTTP and transport failures in the returned response
            ' instead of throwing, so an error status still returns its body and a failed
            ' connection returns String.Empty.
            Dim result As IRestResponse = client.Execute(request)

            If result.Content <> String.Empty Then
                answer = result.Content

            End If

        Catch ex As Exception

            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("An error occured during request " + collab_API_Url + ". - " + ex.Message, ex)
            ' Limit tags in the exception message become < and >, and creator_marker_tag is
            ' appended; the COLLAB helpers below use the same error format.
            answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer
    End Function
    ''' <summary>
    ''' Reads one contact with a bearer token. The GET request goes to the tenant's contact path for
    ''' the service id, contact list id and contact id, with $select and api-version query
    ''' parameters and a 5000 ms timeout. A 200 answer returns only the "content" object of the JSON
    ''' body, re-serialized. A 401 returns an "Unauthorized" text, and any other failure is caught
    ''' by the outer Try and returned as text.
    ''' </summary>
    <WebMethod()>
    Public Function Get_COLLAB_Contact(ByVal collab_API_Url As String, ByVal collab_API_Token As String, ByVal collab_tenantId As String, ByVal collab_serviceid As String, ByVal collab_contactlistid As String, ByVal collab_id As String, ByVal collab_isincontactmanagement As String, ByVal collab_apiversion As String) As String
        Dim answer As String = String.Empty

        Try

            ' The segments are concatenated without encoding, so the ids must already be valid URL
            ' path text.
            Dim Url As String = collab_API_Url + "/" + collab_tenantId + "/contact/v2.0/enterprise/sites/" + collab_serviceid + "/contactlists/" + collab_contactlistid + "/contacts/" + collab_id
            Url = Url + "?$select=" + collab_isincontactmanagement + "&api-version=" + collab_apiversion

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Url)
            Dim httpRequest As HttpWebRequest = CType(request, HttpWebRequest)
            request.Method = "GET"
            request.Headers("authorization") = "Bearer " + collab_API_Token
            request.ContentType = "application/json-patch+json"
            request.Timeout = 5000

            'get Response 
            Dim response As System.Net.HttpWebResponse = Nothing
            Try
                response = CType(httpRequest.GetResponse(), HttpWebResponse)
            Catch wex As WebException

                Dim errorResponse As HttpWebResponse = CType(wex.Response, HttpWebResponse)

                ' Only 401 is turned into an answer here. Every other WebException is rethrown
                ' with Throw, keeping its stack trace, to the outer Catch that logs it.
                If errorResponse IsNot Nothing AndAlso errorResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    answer = "An error occured : Unauthorized." + Replace(Replace(errorResponse.StatusDescription, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
                Else
                    Throw
                End If
            End Try

            ' response stays Nothing only on the 401 path, so the Unauthorized text is what gets
            ' returned.
            If response Is Nothing Then Return answer

            If response.StatusCode = HttpStatusCode.OK Then

                Dim streamResponse As IO.Stream = response.GetResponseStream()
                Dim streamRead As IO.StreamReader = New IO.StreamReader(streamResponse)
                Dim responseString As String = streamRead.ReadToEnd()

                If responseString <> String.Empty Then
                    Try


                        Dim jo As JObject = JObject.Parse(responseString)
                        ' If "content" is missing, SelectToken gives Nothing and ToString throws;
                        ' if it is not an object, the cast throws. Either way the inner Catch
                        ' returns an error text.
                        Dim innerJArray As JObject = CType(jo.SelectToken("content"), JObject)

                        answer = innerJArray.ToString
                    Catch ex As Exception
                        answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
                    End Try


                End If
            Else
                ' Covers success statuses other than 200 that GetResponse did not throw for, e.g.
                ' 204, and reports the numeric code.
                answer = "Rest Api callback error - Error code : " + CInt(response.StatusCode).ToString + creator_marker_tag
            End If

            response.Close()

        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("An error occured during request " + collab_API_Url + ". - " + ex.Message, ex)
            ' Rethrown non-401 WebExceptions land here too, so timeouts and other HTTP errors are
            ' logged with the base URL and returned as text.
            answer = "An error occured Lient_SQL_Query: " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer
    End Function

    ''' <summary>
    ''' Lists the service's contact lists with a bearer token and returns the raw body. There is no
    ''' status handling: an HTTP error status makes GetResponse throw, and the Catch returns it as
    ''' text.
    ''' </summary>
    <WebMethod()>
    Public Function Get_COLLAB_ContactList(ByVal collab_API_Url As String, ByVal collab_API_Token As String, ByVal collab_tenantId As String, ByVal collab_serviceid As String, ByVal collab_isincontactmanagement As String, ByVal collab_apiversion As String) As String
        Dim answer As String = String.Empty

        Try

            Dim Url As String = collab_API_Url + "/" + collab_tenantId + "/contact/v2.0/enterprise/sites/" + collab_serviceid + "/contactlists" + "?$select=" + collab_isincontactmanagement + "&api-version=" + collab_apiversion
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Url)
            request.Method = "GET"
            request.Timeout = 5000
            request.Headers("authorization") = "Bearer " + collab_API_Token
            request.ContentType = "application/json-patch+json"
            ' Only bodies of responses that GetResponse accepted reach jsonContent; an empty body
            ' leaves answer as String.Empty.
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim dataStreamResponse As System.IO.Stream = response.GetResponseStream()
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(dataStreamResponse)
            Dim jsonContent As String = reader.ReadToEnd()
            response.Close()

            If jsonContent <> String.Empty Then
                answer = jsonContent
            End If

        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("An error occured during request " + collab_API_Url + ". - " + ex.Message, ex)
            answer = "An error occured Lient_SQL_Query: " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer
    End Function

    ''' <summary>
    ''' Uses the same request pattern as Get_COLLAB_Contact to read the business outcomes of a
    ''' service. The whole body is returned instead of extracting "content".
    ''' </summary>
    <WebMethod()>
    Public Function Get_COLLAB_BusinessOutcomes(ByVal collab_API_Url As String, ByVal collab_API_Token As String, ByVal collab_tenantId As String, ByVal collab_serviceid As String, ByVal collab_apiversion As String) As String
        Dim answer As String = String.Empty

        Try

            Dim Url As String = collab_API_Url + "/" + collab_tenantId + "/contact/v2.0/enterprise/sites/" + collab_serviceid + "/activity/businessoutcomes"
            Url = Url & "?api-version=" + collab_apiversion

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(Url)
            Dim httpRequest As HttpWebRequest = CType(request, HttpWebRequest)
            request.Method = "GET"
            request.Headers("authorization") = "Bearer " + collab_API_Token
            request.ContentType = "application/json-patch+json"
            request.Timeout = 5000

            'get Response 
            Dim response As System.Net.HttpWebResponse = Nothing
            Try
                response = CType(httpRequest.GetResponse(), HttpWebResponse)
            Catch wex As WebException
                Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
                ' Every WebException is logged with the full URL, including the 401 case that is
                ' then answered.
                Logger.Error("Get Information for the business outcome " + Url + ". - " + wex.Message, wex)

                Dim errorResponse As HttpWebResponse = CType(wex.Response, HttpWebResponse)

                If errorResponse IsNot Nothing AndAlso errorResponse.StatusCode = Net.HttpStatusCode.Unauthorized Then
                    answer = "An error occured : Unauthorized." + Replace(Replace(errorResponse.StatusDescription, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
                Else
                    Throw
                End If
            End Try

            If response Is Nothing Then Return answer

            If response.StatusCode = HttpStatusCode.OK Then

                Dim streamResponse As IO.Stream = response.GetResponseStream()
                Dim streamRead As IO.StreamReader = New IO.StreamReader(streamResponse)
                Dim responseString As String = streamRead.ReadToEnd()

                If responseString <> String.Empty Then
                    Try

                        answer = responseString


                    Catch ex As Exception
                        answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
                    End Try

                End If
            Else
                ' Reached for success statuses other than 200; the numeric status code is returned
                ' with creator_marker_tag.
                answer = "Rest Api callback error - Error code : " + CInt(response.StatusCode).ToString + creator_marker_tag
            End If

            response.Close()

        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("Get Information for the business outcome " + collab_API_Url + ". - " + ex.Message, ex)
            answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer
    End Function
    <WebMethod()>
    Public Function Play_COLLAB_Message(ByVal collab_API_Url As String, ByVal collab_API_Token As String, ByVal collab_gSessionID As String, ByVal collab_gServiceID As String, ByVal collab_gContactID As String, ByVal collab_gBaseServiceUrl As String, ByVal collab_gagentSessionId As String, ByVal collab_gagentId As String, ByVal collab_gInstance As String, ByVal collab_msgid As String) As String
        Dim answer As String = String.Empty

        Try
        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("Get Information for the business outcome " + collab_API_Url + ". - " + ex.Message, ex)
            answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer
    End Function
    ''' <summary>
    ''' Adds a customer through the ICR plugin only. After the session gate, five non-empty checks
    ''' and connection loading, plugin.AddCustomer receives Name, FLname and CampaignId. The success
    ''' text embeds the plugin's JsonContent.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function AddCustomerICR(ByVal Name As String, ByVal FLname As String, ByVal GuidCx As String, ByVal Guid_Company As String, ByVal CampaignId As String) As String
        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        LOGGER.Debug("AddCustomerICR Name : " + Name + " NAme : " + FLname + " - Cx :" + GuidCx + " - Guid_Company :" + Guid_Company)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(GuidCx) Or String.IsNullOrEmpty(GuidCx) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(Name) Or String.IsNullOrEmpty(Name) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(FLname) Or String.IsNullOrEmpty(FLname) Then
            Return "Wrong parameters"
        End If

        If String.IsNullOrEmpty(CampaignId) Or String.IsNullOrEmpty(CampaignId) Then
            Return "Wrong parameters"
        End If

        'check if Cx is in memory
        Dim jsonResponse As String = FillGuidCxInCaseOfNecessary(Guid_Company, GuidCx)
        ' Connection errors are returned before any plugin call, as in the query methods.
        If jsonResponse <> String.Empty Then
            Return "Failed to initialize Cx " & RestoreTags(jsonResponse) & creator_marker_tag
        End If

        ' Only "ICR" is handled; any other plugin name stored for GuidCx returns "Plugin not
        ' supported".
        Select Case Application(GuidCx)(0).ToString
            Case "ICR"
                Using plugin As PluginICR = New PluginICR
                    Dim CX_DB As PluginICR.CX_ICR_Info = CType(Application(GuidCx)(1), PluginICR.CX_ICR_Info)
                    Dim answer As QueryAnswer = plugin.AddCustomer(CX_DB, Name, FLname, CampaignId)
                    If answer.ErrorCode = String.Empty Then
                        Return "The customer has been added - " + answer.JsonContent + creator_marker_tag
                    Else
                        Return "An error occured - " + RestoreTags(answer.ErrorMessage) + creator_marker_tag
                    End If
                End Using
            Case Else
                Return "Plugin not supported"
        End Select

    End Function
    ''' <summary>
    ''' Fetches URL with a default WebRequest and returns the whole body as text. No timeout is set,
    ''' so the framework default applies. Any failure, including an HTTP error status, is logged
    ''' with the URL and returned as an error text.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function Get_URL_Content(ByVal URL As String) As String

        Dim answer As String = String.Empty

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        Try

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim reader As New System.IO.StreamReader(response.GetResponseStream())
            Dim ResponseContent As String = reader.ReadToEnd()
            response.Close()

            answer = ResponseContent

        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("Web Request " + URL + " failed : " + ex.Message, ex)
            answer = "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
        End Try

        Return answer

    End Function

    ''' <summary>
    ''' Sends one email for a company. It first resolves the SMTP server list, cached per company in
    ''' Application state, then picks a server by EmailServerIdSmtp. Finally it hands everything to
    ''' create_email with the company folder as target. Only an empty string from create_email
    ''' counts as success, and configuration failures return fixed texts before any send is
    ''' attempted.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function SendAnEmail(ByVal Sender As String, ByVal Recipient As String, ByVal copyTo As String, ByVal copyCci As String, ByVal replyTo As String, ByVal Email_Object As String, ByVal Body As String, ByVal Attach As String, ByVal Guid_Company As String, ByVal extra As String, ByVal plugin As String, ByVal merge As String, ByVal EmailServerIdSmtp As String) As String

        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        ' The whole body is logged at debug level before the session gate.
        LOGGER.Debug("SendAnEmail Sender : " + Sender + " - Recipient :" + Recipient + " - Email_Object :" + Email_Object + " - Body :" + Body)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        Dim answer As String = String.Empty
        Dim EmailServer As EMAILSERVER = New EMAILSERVER

        'get Email server List (get it from Meltazo or from the application variables
        Dim IN_ARRAY_JSON As ArrayList = New ArrayList

        Try
            ' The cache key is "LIST_EMAIL_SMTP_SERVER_" & Guid_Company; nothing in this class
            ' clears it, so a filled list is reused until the application restarts.
            If Not Application("LIST_EMAIL_SMTP_SERVER_" & Guid_Company) Is Nothing Then
                IN_ARRAY_JSON = Application("LIST_EMAIL_SMTP_SERVER_" & Guid_Company)
            Else
                ' On a cache miss the list is fetched from the admin root URL in AppSettings, with
                ' the designer URL as fallback inside GetInfoEmail.
                Dim jsonResponse As String = GetInfoEmail(ConfigurationManager.AppSettings("MeltazoRootAdmin"), Guid_Company)
                IN_ARRAY_JSON = ParseEmailServerList(jsonResponse)
                ' An empty list is not cached, so the next call fetches again.
                If IN_ARRAY_JSON.Count <> 0 Then
                    Application("LIST_EMAIL_SMTP_SERVER_" & Guid_Company) = IN_ARRAY_JSON
                Else
                    LOGGER.Error("No email server avaibale for company")
                    answer = "No email server available"
                    Return answer
                End If
            End If

            'get Email server based on its ID
            If EmailServerIdSmtp = String.Empty OrElse EmailServerIdSmtp = -1 Then
                EmailServer = IN_ARRAY_JSON(0)
            Else
                For i = 0 To IN_ARRAY_JSON.Count - 1
                    If IN_ARRAY_JSON(i).SMTP_Id = EmailServerIdSmtp Then
                        EmailServer = IN_ARRAY_JSON(i)
                    End If
                Next
            End If

            ' Also covers an id that matched no server, since EmailServer then remains the newly
            ' created EMAILSERVER.
            If (EmailServer.SMTP_Address = String.Empty) Then
                LOGGER.Error("No email server avaibale for company")
                answer = "No email server available for company correctly setup"
            End If
        Catch ex As Exception
            LOGGER.Error("An error occured getting email server info : " + ex.Message, ex)
            ' Any exception while loading or choosing the server returns this fixed text; the
            ' details go only to the log.
            answer = "An error occured getting website Configuration."
        End Try

        If answer <> String.Empty Then
            Return answer
        End If

        Try

            Try

                ' target is the company folder Server.MapPath(save_description) + file_product +
                ' Guid_Company + "/", the same folder saveStatisticsDatas writes to.
                Dim target As String = Server.MapPath(save_description) + file_product + Guid_Company + "/"

                'CREATE email request
                Dim answer_send_email As String = create_email(EmailServer, Sender, Recipient, copyTo, copyCci, replyTo, Email_Object, Body, Attach, target, extra, plugin, merge)
                If answer_send_email = String.Empty Then
                    answer = "Email successfully sent."
                Else
                    ' Besides the two tag replacements, Limit_Return becomes "<br>" in the error
                    ' text from create_email.
                    answer = "An error occured : " + Replace(Replace(Replace(answer_send_email, Limit_Open_Tag, "<"), Limit_Close_Tag, ">"), Limit_Return, "<br>") + creator_marker_tag
                End If

            Catch ex As Exception
                LOGGER.Error("Error sending email from " + Sender + " - " + ex.Message, ex)
                answer = "Exception sending Email : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
            End Try

        Finally
        End Try

        Return answer

    End Function

    ''' <summary>
    ''' Fetches the company's SMTP configuration JSON from API_Service +
    ''' "Desktop/GetConfEmailServerByGuid". If that throws a WebException, it retries the same path
    ''' under the designer root URL in AppSettings, each with a 3000 ms timeout. It returns "" when
    ''' both fail. GetInfoSms and GetInfoCxByGuid follow the same pattern.
    ''' </summary>
    Public Function GetInfoEmail(ByVal API_Service As String, ByVal Guid_Company As String) As String

        Dim InfoJson As String = String.Empty
        ' ServicePointManager.SecurityProtocol is process-wide, so setting TLS 1.2 here also
        ' applies to every later outbound request of the application.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Try
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(API_Service & "Desktop/GetConfEmailServerByGuid?guid_company=" + Guid_Company)
            request.Timeout = 3000
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            InfoJson = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()
        Catch ex As Net.WebException
            ' Only a WebException triggers the fallback; other exceptions, such as
            ' UriFormatException for a malformed root URL, propagate to the caller.
            Try
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(ConfigurationManager.AppSettings("MeltazoRootDesigner") + "Desktop/GetConfEmailServerByGuid?guid_company=" + Guid_Company)
                request.Timeout = 3000
                Dim Response As System.Net.WebResponse = request.GetResponse()
                Dim dataStream As System.IO.Stream = Response.GetResponseStream()
                Dim reader As New System.IO.StreamReader(dataStream)
                InfoJson = reader.ReadToEnd()
                reader.Close()
                dataStream.Close()
                Response.Close()
            Catch ex2 As Net.WebException
                Dim log As ILog = LogManager.GetLogger("RollingLogFileAppender")
                log.Error("Failed to get email Config from Cloud " + API_Service + " and from designer " + ConfigurationManager.AppSettings("MeltazoRootDesigner"), ex2)
            End Try

        End Try

        Return InfoJson

    End Function

    ''' <summary>
    ''' Deserializes the configuration JSON with JavaScriptSerializer and expects a top-level array
    ''' of objects. Each object becomes one EMAILSERVER, keeping the array order that SendAnEmail's
    ''' default choice (index 0) depends on. Keys are matched case-sensitively and others are
    ''' ignored. The loop is late-bound, so a payload that is not an array throws, and SendAnEmail's
    ''' Try catches it.
    ''' </summary>
    Public Function ParseEmailServerList(ByVal jsonAnswer As String) As ArrayList

        Dim EMAILSERVERList As ArrayList = New ArrayList
        Dim ArrayOneClientJson As Object = (New JavaScriptSerializer).Deserialize(Of Object)(jsonAnswer)

        For i As Object = 0 To (CType(ArrayOneClientJson, ICollection).Count - 1)

            Dim OneClientJson As Object = ArrayOneClientJson(i)

            Dim OneEmailServer As EMAILSERVER = New EMAILSERVER

            For Each item As Object In OneClientJson

                If item.Key.ToString = "SMTP_Id" Then
                    ' SMTP_Id must be numeric, since SendAnEmail compares it with the requested
                    ' id.
                    OneEmailServer.SMTP_Id = CType(item.Value, Integer)
                ElseIf item.Key.ToString = "SMTP_Address" Then
                    OneEmailServer.SMTP_Address = CType(item.Value, String)
                ElseIf item.Key.ToString = "SMTP_User" Then
                    OneEmailServer.SMTP_User = CType(item.Value, String)
                ElseIf item.Key.ToString = "SMTP_Password" Then
                    OneEmailServer.SMTP_Password = CType(item.Value, String)
                ElseIf item.Key.ToString = "SMTP_Port" Then
                    OneEmailServer.SMTP_Port = CType(item.Value, String)
                ElseIf item.Key.ToString = "SMTP_Ssl" Then
                    ' The value's text is compared in lower case, so JSON true, "True" and "true"
                    ' all enable SSL; anything else disables it.
                    If item.Value.ToString.ToLower = "true" Then
                        OneEmailServer.SMTP_Ssl = True
                    Else
                        OneEmailServer.SMTP_Ssl = False
                    End If

                End If

            Next

            EMAILSERVERList.Add(OneEmailServer)

        Next

        Return EMAILSERVERList

    End Function

    ''' <summary>
    ''' Sends an SMS through the company's SMSPROVIDER, cached under Application("SMSINFO_" +
    ''' Guid_Company). On a cache miss, GetSmsProviderInfo fetches and parses the provider, and
    ''' ParseSmsProvider stores it under that same key. This method then reads it back from there.
    ''' Only an empty string from create_SMS counts as success.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function SendAnSMS(ByVal Sender As String, ByVal Recipient As String, ByVal Body As String, ByVal Guid_Company As String) As String

        Dim LOGGER As ILog = LogManager.GetLogger("RollingLogFileAppender")
        LOGGER.Debug("SendAnSMS Sender : " + Sender + " - Recipient :" + Recipient + " - Body :" + Body)

        'security enabled ?
        If Session("Travail") Is Nothing Or Session("Travail") = False Then
            Return "@BACK@"
        End If

        Dim answer As String = String.Empty
        Dim SmsProvider As SMSPROVIDER = New SMSPROVIDER

        Try

            ' A cache hit skips every remote call and goes straight to the SMS_Uri check.
            If Not Application("SMSINFO_" + Guid_Company) Is Nothing Then
                SmsProvider = CType(Application("SMSINFO_" + Guid_Company), SMSPROVIDER)
            Else
                Dim FromServer As ArrayList = GetSmsProviderInfo(Guid_Company)
                ' answer takes the first status text from GetSmsProviderInfo: String.Empty when
                ' parsing succeeded, otherwise ParseSmsProvider's error text.
                answer = FromServer(0)(0)
                ' Trace for an unreachable configuration: GetInfoSms returns "", JObject.Parse("")
                ' throws, and ParseSmsProvider returns its error text without storing anything.
                ' This read then gives Nothing, SmsProvider.SMS_Uri throws, and the Catch replaces
                ' the answer with "An error occured getting SMS Provider Information.".
                SmsProvider = Application("SMSINFO_" + Guid_Company)
            End If

            ' Also catches a provider that was stored without an sms_uri property.
            If SmsProvider.SMS_Uri = String.Empty Then
                LOGGER.Error("No SMS provider found for company")
                answer = "No SMS provider found. Please contact administrator."
            End If

        Catch ex As Exception
            LOGGER.Error("An error occured getting SMS Provider Info : " + ex.Message, ex)
            answer = "An error occured getting SMS Provider Information."
        End Try

        If answer <> String.Empty Then
            Return answer
        End If

        Try

            Try

                'send SMS
                Dim answer_send_SMS As String = create_SMS(SmsProvider, Sender, Recipient, Body)
                If answer_send_SMS = String.Empty Then
                    answer = "SMS sent successfully."
                Else
                    ' Besides the tag replacements, Limit_Return becomes "<br>", as in
                    ' SendAnEmail.
                    answer = "An error occured : " + Replace(Replace(Replace(answer_send_SMS, Limit_Open_Tag, "<"), Limit_Close_Tag, ">"), Limit_Return, "<br>") + creator_marker_tag
                End If
            Catch ex As Exception
                LOGGER.Error("Error sending SMS from " + Sender + " - " + ex.Message, ex)
                answer = "Exception sending SMS : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + creator_marker_tag
            End Try

        Finally
        End Try

        Return answer

    End Function
    ''' <summary>
    ''' Returns a two-element list: index 0 is a list of status texts and index 1 an SMSPROVIDER.
    ''' SendAnSMS calls it only when the cache entry is Nothing, so the fetch-and-parse branch runs.
    ''' Caching the provider in Application is a side effect of that branch, and SendAnSMS reads the
    ''' cache right afterwards.
    ''' </summary>
    Private Function GetSmsProviderInfo(ByVal Guid_Company As String) As ArrayList

        Dim IdServer As String = String.Empty
        Dim Sms_Provider As SMSPROVIDER = New SMSPROVIDER
        Dim GlobalAnswer As ArrayList = New ArrayList
        Dim answerplugin As ArrayList = New ArrayList

        Try

            If Not Application("SMSINFO_" + Guid_Company) Is Nothing Then
                IdServer = CType(Application("SMSINFO_" + Guid_Company), String)
            Else
                Dim jsonResponse As String = GetInfoSms(ConfigurationManager.AppSettings("MeltazoRootAdmin"), Guid_Company)
                ' ParseSmsProvider returns "" on success or an error text; either way the text
                ' goes into index 0.
                IdServer = ParseSmsProvider(jsonResponse, Guid_Company)
                If IdServer <> String.Empty Then
                    answerplugin.Add(IdServer)
                Else
                    answerplugin.Add(String.Empty)
                End If
                Sms_Provider = Application("SMSINFO_" + Guid_Company)
            End If
        Catch ex As Exception
            ' Any exception becomes a status text at index 0, with the limit tags turned into <
            ' and >.
            answerplugin.Add("An error occured when loading SMSINFO Plugin - " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + ".")
        End Try

        GlobalAnswer.Add(answerplugin)
        GlobalAnswer.Add(Sms_Provider)

        Return GlobalAnswer

    End Function
    ''' <summary>
    ''' Same primary-then-designer fallback as GetInfoEmail, for Desktop/GetSmsProviderInfoByGuid;
    ''' returns the raw JSON, or "" when both requests fail with a WebException.
    ''' </summary>
    Public Function GetInfoSms(ByVal API_Service As String, ByVal Guid_Company As String) As String

        Dim InfoJson As String = String.Empty
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Try

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(API_Service & "Desktop/GetSmsProviderInfoByGuid?guid_company=" + Guid_Company)
            request.Timeout = 3000
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            InfoJson = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()

        Catch ex As Net.WebException

            Try
                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(ConfigurationManager.AppSettings("MeltazoRootDesigner") + "Desktop/GetSmsProviderInfoByGuid?guid_company=" + Guid_Company)
                request.Timeout = 3000
                Dim Response As System.Net.WebResponse = request.GetResponse()
                Dim dataStream As System.IO.Stream = Response.GetResponseStream()
                Dim reader As New System.IO.StreamReader(dataStream)
                InfoJson = reader.ReadToEnd()
                reader.Close()
                dataStream.Close()
                Response.Close()
            Catch ex2 As Net.WebException
                Dim log As ILog = LogManager.GetLogger("RollingLogFileAppender")
                log.Error("Failed to get SMS Config from Cloud " + API_Service + " and from designer " + ConfigurationManager.AppSettings("MeltazoRootDesigner"), ex2)
            End Try

        End Try

        Return InfoJson

    End Function
    ''' <summary>
    ''' Reads {anyName: [ {sms_uri, sms_username, sms_apikey}, ... ], ...}, matching property names
    ''' case-insensitively, into a single SMSPROVIDER. That one instance is stored in Application
    ''' after every row, so each field ends with the last value seen for it. Returns "" on success
    ''' or an error text when the JSON cannot be parsed, and nothing is stored when no row is read.
    ''' </summary>
    Public Function ParseSmsProvider(ByVal jsonAnswer As String, ByVal Guid_Company As String) As String

        Try

            Dim smsprovider As SMSPROVIDER = New SMSPROVIDER
            Dim jo As JObject = JObject.Parse(jsonAnswer)
            Dim children As List(Of JToken) = jo.Children.ToList

            For Each property_To_read As JProperty In children
                property_To_read.CreateReader()
                'parse each row in the request array
                Dim innerJArray As JArray = JArray.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                If innerChildren.Count > 0 Then

                    For Each row As JToken In innerChildren
                        Dim rowJarray As JObject = JObject.Parse(row.ToString)
                        Dim rowchildren As List(Of JToken) = rowJarray.Children.ToList
                        For Each row_property As JProperty In rowchildren
                            If row_property.Name.ToLower = "sms_uri" Then
                                smsprovider.SMS_Uri = CType(row_property.Value, String)
                            ElseIf row_property.Name.ToLower = "sms_username" Then
                                smsprovider.SMS_Username = CType(row_property.Value, String)
                            ElseIf row_property.Name.ToLower = "sms_apikey" Then
                                smsprovider.SMS_Apikey = CType(row_property.Value, String)
                            End If
                        Next
                        ' Stored after every row; a parse failure on a later row still leaves the
                        ' fields gathered so far cached.
                        Application("SMSINFO_" + Guid_Company) = smsprovider
                    Next

                End If

            Next

        Catch ex As Exception
            Dim Logger As ILog = LogManager.GetLogger("RollingLogFileAppender")
            Logger.Error("Exception parsing SMSProvider Json " + ex.Message, ex)
            Return "An error occured : " + Replace(Replace(ex.Message, Limit_Open_Tag, "<"), Limit_Close_Tag, ">") + "."
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Makes sure Application(GuidCx) holds a usable connection entry; returns String.Empty on
    ''' success or an error text. On a cache miss it fetches the Cx configuration, deserializes a
    ''' CxConfiguration, runs InitCX of the plugin named by Access_Plugin and caches {plugin name,
    ''' info}. Failed initializations are returned and not cached, so the next call tries again. On
    ''' a cache hit it only checks whether the stored info carries an error, and callers clear the
    ''' entry to force a new InitCX.
    ''' </summary>
    Private Function FillGuidCxInCaseOfNecessary(ByVal Guid_Company As String, ByVal GuidCx As String) As String

        If Application(GuidCx) Is Nothing Then

            'Get The Cx information from main ConfigFile
            Dim jsonResponse As String = GetInfoCxByGuid(ConfigurationManager.AppSettings("MeltazoRootAdmin"), Guid_Company, GuidCx)

            If jsonResponse <> String.Empty Then

                ' Deserialization errors are not caught here and reach the caller.
                Dim CxConfig As CxConfiguration = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CxConfiguration)(jsonResponse)

                'store in memory the current connexion info
                If CxConfig.Access_Plugin = String.Empty Or CxConfig.Access_Plugin.ToUpper = "SQL_SERVER" Then 'SQL Server
                    Using plugin As PluginSQL = New PluginSQL

                        Dim CX As PluginSQL.CX_DESCRIPTION = New PluginSQL.CX_DESCRIPTION
                        CX.Catalog = CxConfig.Catalog
                        CX.Server = CxConfig.Server
                        CX.Cx_User = CxConfig.Cx_User
                        CX.Cx_Pwd = CxConfig.Cx_Pwd

                        Dim answer As PluginSQL.CX_SQL_Info = plugin.InitCX(CX)
                        answer.Designation = CxConfig.Designation
                        ' The SQL and MySQL branches store fixed names, "SQL_Server" and
                        ' "MySql_Maria", which match the callers' Case labels however
                        ' Access_Plugin was spelled.
                        answer.Plugin = "SQL_Server"
                        If answer.ErrorCode = String.Empty Then

                            Dim generalArray As ArrayList = New ArrayList
                            generalArray.Add(answer.Plugin)
                            generalArray.Add(answer)

                            ' The entry is stored under CxConfig.Guid_Cx from the fetched
                            ' configuration, not under the GuidCx argument. Callers then read
                            ' Application(GuidCx), so the two values must be equal for the lookup
                            ' to succeed.
                            Application(CxConfig.Guid_Cx) = generalArray
                        Else
                            Return answer.ErrorMessage
                        End If

                    End Using 'plugin whith SQL Server
                ElseIf CxConfig.Access_Plugin.ToUpper = "MYSQL_MARIA" Then 'mySql

                    Using plugin As PluginMySQL = New PluginMySQL

                        Dim CX As PluginMySQL.CX_DESCRIPTION = New PluginMySQL.CX_DESCRIPTION
                        CX.Catalog = CxConfig.Catalog
                        CX.Server = CxConfig.Server
                        CX.Cx_User = CxConfig.Cx_User
                        CX.Cx_Pwd = CxConfig.Cx_Pwd
                        Dim answer As PluginMySQL.CX_MySQL_Info = plugin.InitCX(CX)
                        answer.Designation = CxConfig.Designation
                        answer.Plugin = "MySql_Maria"

                        If answer.ErrorCode = String.Empty Then

                            Dim generalArray As ArrayList = New ArrayList
                            generalArray.Add(answer.Plugin)
                            generalArray.Add(answer)

                            Application(CxConfig.Guid_Cx) = generalArray
                        Else
                            Return answer.ErrorMessage
                        End If

                    End Using

                ElseIf CxConfig.Access_Plugin.ToUpper = "NIXXIS" Then 'NIXXIS
                    Using plugin As PluginNIXXIS = New PluginNIXXIS

                        Dim CX As PluginNIXXIS.CX_DESCRIPTION = New PluginNIXXIS.CX_DESCRIPTION
                        CX.URI = CxConfig.Ws_Addr
                        CX.Nixxis_User = CxConfig.Cx_User
                        CX.Nixxis_Pwd = CxConfig.Cx_Pwd
                        Dim answer As PluginNIXXIS.CX_NIXXIS_Info = plugin.InitCX(CX)
                        answer.Designation = CxConfig.Designation
                        ' The raw Access_Plugin is stored here and in the COLLAB and ICR branches.
                        ' Callers' Case "NIXXIS" therefore matches only an upper-case spelling:
                        ' "Nixxis" passes the ToUpper test here but matches no Case later.
                        answer.Plugin = CxConfig.Access_Plugin
                        If answer.ErrorCode = String.Empty Then

                            Dim generalArray As ArrayList = New ArrayList
                            generalArray.Add(answer.Plugin)
                            generalArray.Add(answer)

                            Application(CxConfig.Guid_Cx) = generalArray
                        Else
                            Return answer.ErrorMessage
                        End If

                    End Using

                ElseIf CxConfig.Access_Plugin.ToUpper = "COLLAB" Then 'COLLAB
                    Using plugin As PluginCollab = New PluginCollab

                        Dim CX As PluginCollab.CX_DESCRIPTION = New PluginCollab.CX_DESCRIPTION
                        CX.URI = CxConfig.Ws_Addr
                        CX.Collab_username = CxConfig.Cx_User
                        CX.Collab_password = CxConfig.Cx_Pwd
                        CX.Collab_scope = CxConfig.Server
                        ' Catalog packs "client_id;client_secret", and Path_Sentence packs
                        ' "tenant;url to contact;service id;contact list id". For example,
                        ' "ten1;contacts;12;7" gives ServiceID 12 and ContactListID 7. Val reads
                        ' leading digits, so "12x" gives 12 and "x" gives 0. Fewer segments than
                        ' expected throw IndexOutOfRangeException out of this function.
                        Dim jsonSplit() = Split(CxConfig.Catalog, ";")
                        CX.Collab_client_id = jsonSplit(0)
                        CX.Collab_client_secret = jsonSplit(1)
                        Dim jsonSentencePathSplit() = Split(CxConfig.Path_Sentence, ";")
                        CX.Collab_tenant = jsonSentencePathSplit(0)
                        CX.Collab_Url_To_Contact = jsonSentencePathSplit(1)
                        CX.Collab_ServiceID = CInt(Val(jsonSentencePathSplit(2)))
                        CX.Collab_ContactListID = CInt(Val(jsonSentencePathSplit(3)))
                        Dim answer As PluginCollab.CX_Collab_Info = plugin.InitCX(CX)
                        answer.Designation = CxConfig.Designation
                        answer.Plugin = CxConfig.Access_Plugin
                        If answer.ErrorCode = String.Empty Then

                            Dim generalArray As ArrayList = New ArrayList
                            generalArray.Add(answer.Plugin)
                            generalArray.Add(answer)

                            Application(CxConfig.Guid_Cx) = generalArray
                        Else
                            Return answer.ErrorMessage
                        End If

                    End Using

                ElseIf CxConfig.Access_Plugin.ToUpper = "ICR" Then 'ICR
                    ' ICR is the last recognized name; any other Access_Plugin value caches
                    ' nothing and the function still returns String.Empty.
                    Using plugin As PluginICR = New PluginICR

                        Dim CX As PluginICR.CX_DESCRIPTION = New PluginICR.CX_DESCRIPTION
                        CX.URI = CxConfig.Ws_Addr
                        CX.ICR_User = CxConfig.Cx_User
                        CX.ICR_Pwd = CxConfig.Cx_Pwd
                        ' ICR takes the whole Path_Sentence as Extra_Fields, without splitting.
                        CX.Extra_Fields = CxConfig.Path_Sentence
                        Dim answer As PluginICR.CX_ICR_Info = plugin.InitCX(CX)
                        answer.Designation = CxConfig.Designation
                        answer.Plugin = CxConfig.Access_Plugin
                        If answer.ErrorCode = String.Empty Then

                            Dim generalArray As ArrayList = New ArrayList
                            generalArray.Add(answer.Plugin)
                            generalArray.Add(answer)

                            Application(CxConfig.Guid_Cx) = generalArray
                        Else
                            Return answer.ErrorMessage
                        End If

                    End Using
                End If

            Else
                ' An empty configuration reply, meaning both URLs failed in GetInfoCxByGuid,
                ' becomes this text and nothing is cached.
                Return "Cloud server not answering."
            End If

        Else

            'check if the stored connection reported an error
            If Application(GuidCx)(0) <> String.Empty Then

                ' On a cache hit the stored info is read late-bound. A non-empty ErrorMessage is
                ' returned joined to ErrorCode with CONCATENATION, and the entry stays cached.
                If Application(GuidCx)(1).ErrorMessage <> String.Empty Then
                    Return Application(GuidCx)(1).ErrorMessage + CONCATENATION + Application(GuidCx)(1).ErrorCode
                End If
            Else
                ' An empty plugin name in element 0 is reported as "plugin not present in memory".
                If Application(GuidCx)(0) = String.Empty Then

                    Return "plugin not present in memory"
                End If
            End If

        End If

        'returning empty means no error
        Return String.Empty

    End Function

    ''' <summary>
    ''' Fetches one Cx configuration for a company from Desktop/GetADBCxByGuidCx. It tries
    ''' API_Service first and the designer root URL from AppSettings if the first request throws a
    ''' WebException, each with a 3000 ms timeout. Guid_Company and Guid_Cx are appended to the
    ''' query string unencoded. Returns "" when both fail.
    ''' </summary>
    Public Function GetInfoCxByGuid(ByVal API_Service As String, ByVal Guid_Company As String, ByVal Guid_Cx As String) As String

        Dim InfoJson As String = String.Empty
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Try

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(API_Service + "Desktop/GetADBCxByGuidCx?guid_company=" + Guid_Company + "&guid_cx=" + Guid_Cx)
            request.Timeout = 3000
            Dim response As System.Net.WebResponse = request.GetResponse()
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            InfoJson = reader.ReadToEnd()
            reader.Close()
            dataStream.Close()
            response.Close()

        Catch ex As Net.WebException

            Try

                Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(ConfigurationManager.AppSettings("MeltazoRootDesigner") + "Desktop/GetADBCxByGuidCx?guid_company=" + Guid_Company + "&guid_cx=" + Guid_Cx)
                request.Timeout = 3000
                Dim Response As System.Net.WebResponse = request.GetResponse()
                Dim dataStream As System.IO.Stream = Response.GetResponseStream()
                Dim reader As New System.IO.StreamReader(dataStream)
                InfoJson = reader.ReadToEnd()
                reader.Close()
                dataStream.Close()
                Response.Close()

            Catch ex2 As Net.WebException
                Dim log As ILog = LogManager.GetLogger("RollingLogFileAppender")
                log.Error("Failed to get Cx Config from Cloud " + API_Service + " and from designer " + ConfigurationManager.AppSettings("MeltazoRootDesigner"), ex2)
            End Try

        End Try

        Return InfoJson
    End Function

    ''' <summary>
    ''' Looks up a key column name in a two-level JSON object. The second argument is matched
    ''' against the top-level names and the third against the names inside the matching entry, both
    ''' case-sensitively. For {"c1":{"T":"Id"}}, GetPK(json, "c1", "T") returns "Id", and any miss
    ''' returns String.Empty. Empty or invalid JSON throws, which the parsers' Catch turns into an
    ''' error line.
    ''' </summary>
    Private Function GetPK(ByVal JSON As String, ByVal Table As String, ByVal keyCX As String) As String

        Dim jo As JObject = JObject.Parse(JSON)
        Dim children As List(Of JToken) = jo.Children.ToList

        For Each property_To_read As JProperty In children

            property_To_read.CreateReader()

            If Table = property_To_read.Name Then

                'parse each row in the request array
                Dim innerJArray As JObject = JObject.Parse(property_To_read.Value.ToString)
                Dim innerChildren As List(Of JToken) = innerJArray.Children.ToList

                For Each value_property As JProperty In innerChildren

                    value_property.CreateReader()

                    'get all values 
                    If keyCX = value_property.Name Then
                        ' First is the property's value, so a string value is returned as plain
                        ' text and a nested object as its JSON text.
                        Return value_property.First.ToString
                    End If
                Next

            End If

        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Called by ReadWrite when LOGOUTAGENT is True, and also exposed as a web method. When HISTO
    ''' is non-empty and Session("TrackMyAgent") is true, it passes the admin root URL from
    ''' AppSettings, Session("Session_GuidHisto"), HISTO and Session("Guid_Company") to
    ''' create_HISTO. It returns String.Empty whenever no exception is raised.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function askServerToDisconnectUserInAFewSeconds(ByVal DELAY As Integer, ByVal HISTO As String) As String
        If HISTO <> String.Empty And Session("TrackMyAgent") Then
            'delete session from history
            'call ws
            create_HISTO(ConfigurationManager.AppSettings("MeltazoRootAdmin"), Session("Session_GuidHisto"), HISTO, Session("Guid_Company"))
        End If

        Return String.Empty
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function askAIServerToDisconnectUserInAFewSeconds(ByVal DELAY As Integer) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Appends one line to a monthly statistics file per script, kept in the company folder. The
    ''' file name is guid_script + statistic_file + year + two-digit month +
    ''' statistic_file_extension. A new file gets header then line, while an existing file gets only
    ''' line. Every exception is swallowed and String.Empty is returned in every case.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function saveStatisticsDatas(ByVal guid_company As String, ByVal guid_script As String, ByVal header As String, ByVal line As String) As String

        'create directory if not exists

        Try

            Dim companyFolder As String = Server.MapPath(save_description) + file_product + guid_company + "/"
            ' Both setup.IsUnderFolder checks must pass, one for the company folder under the
            ' product folder and one for the script file prefix under the company folder;
            ' otherwise nothing is created or written.
            If Not setup.IsUnderFolder(Server.MapPath(save_description) + file_product, companyFolder) OrElse Not setup.IsUnderFolder(companyFolder, companyFolder + guid_script + statistic_file) Then Return String.Empty
            ' The company folder is created only after both path checks, before the file is
            ' opened.
            create_directory(Server.MapPath(save_description) + file_product + guid_company + "/")

            'create file for the guid_script
            Dim formatDateForFileName = Now.Year.ToString + Right("00" + Now.Month.ToString, 2)
            ' Right("00" + month, 2) pads the month, so month 3 becomes "03" and each script gets
            ' a new file every calendar month.
            Dim fs_FileName As New System.IO.FileInfo(Server.MapPath(save_description) + file_product + guid_company + "/" + guid_script + statistic_file + formatDateForFileName + statistic_file_extension)

            ' The existence check decides whether the header is written, so each monthly file
            ' starts with header exactly once, on its first line.
            If fs_FileName.Exists Then
                ' AppendText adds to the end of the existing file; the Using block closes the
                ' writer after the single line.
                Using objWriter As System.IO.StreamWriter = System.IO.File.AppendText(Server.MapPath(save_description) + file_product + guid_company + "/" + guid_script + statistic_file + formatDateForFileName + statistic_file_extension)
                    objWriter.WriteLine(line)
                End Using
            Else
                ' A new StreamWriter creates the file, writes header then line, and closes it when
                ' the Using block ends.
                Using Lewriter As IO.StreamWriter = New IO.StreamWriter(Server.MapPath(save_description) + file_product + guid_company + "/" + guid_script + statistic_file + formatDateForFileName + statistic_file_extension)
                    Lewriter.WriteLine(header)
                    Lewriter.WriteLine(line)
                End Using
            End If

        Catch

        End Try

        Return String.Empty

    End Function

End Class
