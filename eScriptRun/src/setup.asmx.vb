Imports System.ComponentModel
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Xml.XPath
Imports System.IO
Imports log4net
Imports System.Web.HttpContext
Imports evveLix
Imports evveLix.PluginSQL
Imports evveLix.PluginMySQL
Imports evveLix.PluginNIXXIS
Imports evveLix.PluginICR
Imports evveLix.PluginCollab
Imports MySql.Data.MySqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

' Pour autoriser l'appel de ce service Web depuis un script à l'aide d'ASP.NET AJAX, supprimez les marques de commentaire de la ligne suivante.
<System.Web.Script.Services.ScriptService()> _
<System.Web.Services.WebService(Namespace:="http://rundb.example/RunDB_Setup/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class setup
    Inherits System.Web.Services.WebService

    <WebMethod(EnableSession:=True)> _
    Public Function GetRunningVersion() As String
        Session(Ctes.SessionEnum.Runtime_Version.ToString) = GetType(setup).Assembly.GetName().Version.ToString() & "." & ConfigurationManager.AppSettings(Ctes.KEY_BUILD_DATE)
        Return Session(Ctes.SessionEnum.Runtime_Version.ToString)
    End Function

    ''' <summary>
    ''' Lists the application's appSettings as one "key:  value" line per entry, each ending in
    ''' CRLF, in AllKeys order. Two keys are left out: the accepted-source list that GetCheckSumFile
    ''' reads, and the back-database setting that InsertData uses for its MySQL connection. With no
    ''' settings the result is an empty string.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetRunningConfig() As String
        Dim mysetting As System.Collections.Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim ret As String = String.Empty
        Dim s As String
        For Each s In mysetting.AllKeys
            ' Key names are compared exactly and case-sensitively, so any other setting that must
            ' stay out of this listing has to be added to this condition by its exact name.
            If s = "syncPwd" Or s = Ctes.KEY_BACK_DB Then Continue For
            ret &= s & ":  " & mysetting(s) & vbCrLf
        Next

        Return ret
    End Function


    ''' <summary>
    ''' Reports the state of a task running for one company. TextHelper.RunningTasks is looked up by
    ''' the company GUID, and when an entry exists its Hashtable is serialized to a JSON object with
    ''' JavaScriptSerializer. An unknown company, or one with no entry, gets an empty string rather
    ''' than "{}", so callers must test for an empty answer before parsing.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetTARunning(Guid_Company As String) As String
        If TextHelper.RunningTasks.ContainsKey(Guid_Company) Then
            Dim info As Hashtable = TextHelper.RunningTasks(Guid_Company)
            ' return message
            Dim ser As New JavaScriptSerializer()
            Dim content = ser.Serialize(info)
            Return content
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns checksums of the template files under HTML_TEMPLATE/Init so that a caller can
    ''' compare them with its own copies. The call is gated on the HTTP_SOURCE server variable,
    ''' which is how ASP.NET exposes an incoming "Source" request header. That value must equal one
    ''' entry of the semicolon-separated syncPwd setting; otherwise the method returns an empty
    ''' string. Any exception during this check, such as a missing setting making Split fail, also
    ''' returns an empty string, so an empty answer never means "no files".
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetCheckSumFile() As String


        Try
            Dim source As String = HttpContext.Current.Request.ServerVariables("HTTP_SOURCE")
            Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")

            MyLog.Debug("Found HTTP_SOURCE :" & source & " checking in password list")

            Dim SyncPasswords As String = ConfigurationManager.AppSettings("syncPwd")

            ' String.IsNullOrEmpty is tested first, so a request without the header is refused
            ' before the list is split. Array.IndexOf compares whole strings exactly. With the
            ' setting "a;b", a source of "b" passes, but "B", "a;b" or " b" are refused.
            If String.IsNullOrEmpty(source) OrElse Array.IndexOf(SyncPasswords.Split(";"c), source) < 0 Then
                MyLog.Error("SECURITY INVALIDE SOURCE IP:" & source & " is not an accepted source")
                Return String.Empty
            End If


        Catch ex As Exception
            LogManager.GetLogger("InstallLogger").Error("SECURITY ERROR ON LOADONE_AND_UPDATE")
            Return String.Empty
        End Try

        ' The result concatenates "label|checksum" pairs with no separator between one checksum
        ' and the next label. An example is
        ' "/Init/ArticleWeb.aspx|<sum1>//Init//global.asax|<sum2>/Init/Rewrite.js|<sum3>…". The
        ' seven entries always come in the order written below, so reordering or relabelling them
        ' changes the returned text.
        Dim paths As String = String.Empty
        ' For ArticleWeb and global.asax, the checksum is taken from the .vb code-behind file,
        ' while the label names the page without the .vb suffix.
        Dim fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/ArticleWeb.aspx.vb"
        paths += "/Init/ArticleWeb.aspx|" & TextHelper.FileChecksum(fname)
        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/global.asax.vb"
        ' This label and the web.config label are written with doubled slashes, unlike the other
        ' five. They appear in the output exactly as written here.
        paths += "//Init//global.asax|" & TextHelper.FileChecksum(fname)

        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/Rewrite.js"
        paths += "/Init/Rewrite.js|" & TextHelper.FileChecksum(fname)
        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/robots.txt"
        paths += "/Init/robots.txt|" & TextHelper.FileChecksum(fname)
        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/Timer_Article_Web.aspx"
        paths += "/Init/Timer_Article_Web.aspx|" & TextHelper.FileChecksum(fname)
        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/Liste_Article.aspx"
        paths += "/Init/Liste_Article.aspx|" & TextHelper.FileChecksum(fname)

        fname = Server.MapPath("~/") + "HTML_TEMPLATE/Init/web.config"
        paths += "//Init//web.config|" & TextHelper.FileChecksum(fname)

        Return paths
    End Function


    ''' <summary>
    ''' Opens every connection described in the JSON array ListCx through the plugin its
    ''' Access_Plugin selects. Each successful InitCX stores a two-item ArrayList, [plugin constant,
    ''' returned info object], in Application state under Guid_Cx joined with the current SessionID.
    ''' That joined string is the token all the other table and SQL web methods expect. Every
    ''' handled entry adds one status line, OK with table and view counts or KO with the cleaned
    ''' error. The lines are returned as a JSON array of {"Content": …} objects in input order.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function InitExterne(ByVal ListCx As String) As String
        Dim MyListCx As CxConfiguration() = JsonConvert.DeserializeObject(Of CxConfiguration())(ListCx)
        Dim liste As New ArrayList

        For i As Integer = 0 To MyListCx.Length - 1
            ' An empty Access_Plugin selects the SQL plugin. VB's string = treats Nothing as "",
            ' so a missing value lands here as well, and ToUpper in the later branches is never
            ' called on Nothing. This test compares case-sensitively, while the later ones
            ' upper-case Access_Plugin first. An entry that matches no branch is skipped silently
            ' and adds no status line.
            If MyListCx(i).Access_Plugin = String.Empty Or MyListCx(i).Access_Plugin = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim res1 As CX_SQL_Info
                    Dim localdescription = New PluginSQL.CX_DESCRIPTION
                    localdescription.Catalog = MyListCx(i).Catalog
                    localdescription.Server = MyListCx(i).Server
                    localdescription.Cx_User = MyListCx(i).Cx_User
                    localdescription.Cx_Pwd = MyListCx(i).Cx_Pwd
                    res1 = MySQL.InitCX(localdescription)
                    res1.Designation = MyListCx(i).Designation
                    res1.Plugin = Ctes.PLUGIN_CX_SQL
                    ' VB string equality makes both Nothing and "" count as success. Only
                    ' successful connections are stored. A KO line still prints the GUID token,
                    ' but a later call with it returns INVALID_SESSION_PARAMETER unless an earlier
                    ' successful call stored that same key.
                    If res1.ErrorCode = String.Empty Then
                        Dim thearray As New ArrayList
                        thearray.Add(res1.Plugin)
                        thearray.Add(res1)
                        ' Application state is shared by all sessions and outlives this request.
                        ' The SessionID suffix keeps different sessions' tokens apart for the same
                        ' Guid_Cx. Calling again with the same Guid_Cx in the same session
                        ' replaces the stored entry. The entry stays until removeApplicationKey
                        ' clears it or the application restarts.
                        Application(MyListCx(i).Guid_Cx & Session.SessionID) = thearray
                        ' This OK line carries the designation, plugin constant, table and view
                        ' counts, and the token. The same tag layout is used in all five branches.
                        liste.Add("<CX>" & res1.Designation & "</CX> <PLUGIN> : " & res1.Plugin & "</PLUGIN> <NB_TABLES>" & res1.Tables.ToString() & "</NB_TABLES><NB_VIEWS>" & res1.Views.ToString() & "</NB_VIEWS> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>OK</STATUS> ")
                    Else
                        ' Only the error text goes through TextHelper.CleanMessage before it is
                        ' embedded in the KO line. The designation and error code are inserted as
                        ' they are.
                        res1.ErrorMessage = TextHelper.CleanMessage(res1.ErrorMessage)
                        liste.Add("<CX>" & res1.Designation & "</CX> <PLUGIN> : " & res1.Plugin & "</PLUGIN> <ERROR_CODE>" & res1.ErrorCode & "</ERROR_CODE> <ERROR_MESSAGE>" & res1.ErrorMessage & "</ERROR_MESSAGE> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>KO</STATUS> ")
                    End If
                End Using
            ElseIf MyListCx(i).Access_Plugin.ToUpper = Ctes.PLUGIN_CX_MYSQL Then
                ' Same flow as the SQL branch, using the MySQL plugin. The Plugin value set here
                ' is what every later method reads from the stored entry to decide which plugin
                ' class to instantiate.
                Using MyMYSQL As New evveLix.PluginMySQL
                    Dim res2 As CX_MySQL_Info
                    Dim localdescription = New PluginMySQL.CX_DESCRIPTION
                    localdescription.Catalog = MyListCx(i).Catalog
                    localdescription.Server = MyListCx(i).Server
                    localdescription.Cx_User = MyListCx(i).Cx_User
                    localdescription.Cx_Pwd = MyListCx(i).Cx_Pwd
                    res2 = MyMYSQL.InitCX(localdescription)
                    res2.Designation = MyListCx(i).Designation
                    res2.Plugin = Ctes.PLUGIN_CX_MYSQL
                    If res2.ErrorCode = String.Empty Then
                        Dim thearray2 As New ArrayList
                        thearray2.Add(res2.Plugin)
                        thearray2.Add(res2)
                        Application(MyListCx(i).Guid_Cx & Session.SessionID) = thearray2
                        liste.Add("<CX>" & res2.Designation & "</CX> <PLUGIN> : " & res2.Plugin & "</PLUGIN> <NB_TABLES>" & res2.Tables.ToString() & "</NB_TABLES><NB_VIEWS>" & res2.Views.ToString() & "</NB_VIEWS> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>OK</STATUS> ")
                    Else
                        res2.ErrorMessage = TextHelper.CleanMessage(res2.ErrorMessage)
                        liste.Add("<CX>" & res2.Designation & "</CX> <PLUGIN> : " & res2.Plugin & "</PLUGIN> <ERROR_CODE>" & res2.ErrorCode & "</ERROR_CODE> <ERROR_MESSAGE>" & res2.ErrorMessage & "</ERROR_MESSAGE> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>KO</STATUS> ")
                    End If
                End Using
            ElseIf MyListCx(i).Access_Plugin.ToUpper = Ctes.PLUGIN_CX_NIXXIS Then
                ' For this plugin, the web-service address (Ws_Addr) and the user and password are
                ' passed, not a server and catalog. The OK line still reports the Tables and Views
                ' counts from the returned info.
                Using MyNIXIS As New evveLix.PluginNIXXIS
                    Dim res As CX_NIXXIS_Info
                    Dim localdescription = New PluginNIXXIS.CX_DESCRIPTION
                    localdescription.URI = MyListCx(i).Ws_Addr
                    localdescription.Nixxis_User = MyListCx(i).Cx_User
                    localdescription.Nixxis_Pwd = MyListCx(i).Cx_Pwd
                    res = MyNIXIS.InitCX(localdescription)
                    res.Designation = MyListCx(i).Designation
                    res.Plugin = Ctes.PLUGIN_CX_NIXXIS
                    If res.ErrorCode = String.Empty Then
                        Dim thearray As New ArrayList
                        thearray.Add(res.Plugin)
                        thearray.Add(res)
                        Application(MyListCx(i).Guid_Cx & Session.SessionID) = thearray
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <NB_TABLES>" & res.Tables.ToString() & "</NB_TABLES><NB_VIEWS>" & res.Views.ToString() & "</NB_VIEWS> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>OK</STATUS> ")
                    Else
                        res.ErrorMessage = TextHelper.CleanMessage(res.ErrorMessage)
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <ERROR_CODE>" & res.ErrorCode & "</ERROR_CODE> <ERROR_MESSAGE>" & res.ErrorMessage & "</ERROR_MESSAGE> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>KO</STATUS> ")
                    End If

                End Using
            ElseIf MyListCx(i).Access_Plugin.ToUpper = Ctes.PLUGIN_CX_ICR Then
                ' Same pattern as the PLUGIN_CX_NIXXIS branch. In addition, Path_Sentence is
                ' passed through unchanged as Extra_Fields.
                Using plug_ICR As New evveLix.PluginICR
                    Dim res As CX_ICR_Info
                    Dim localdescription = New PluginICR.CX_DESCRIPTION
                    localdescription.URI = MyListCx(i).Ws_Addr
                    localdescription.ICR_User = MyListCx(i).Cx_User
                    localdescription.ICR_Pwd = MyListCx(i).Cx_Pwd
                    localdescription.Extra_Fields = MyListCx(i).Path_Sentence ' deal with extra fields
                    res = plug_ICR.InitCX(localdescription)
                    res.Designation = MyListCx(i).Designation
                    res.Plugin = Ctes.PLUGIN_CX_ICR
                    If res.ErrorCode = String.Empty Then
                        Dim thearray As New ArrayList
                        thearray.Add(res.Plugin)
                        thearray.Add(res)
                        Application(MyListCx(i).Guid_Cx & Session.SessionID) = thearray
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <NB_TABLES>" & res.Tables.ToString() & "</NB_TABLES><NB_VIEWS>" & res.Views.ToString() & "</NB_VIEWS> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>OK</STATUS> ")
                    Else
                        res.ErrorMessage = TextHelper.CleanMessage(res.ErrorMessage)
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <ERROR_CODE>" & res.ErrorCode & "</ERROR_CODE> <ERROR_MESSAGE>" & res.ErrorMessage & "</ERROR_MESSAGE> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>KO</STATUS> ")
                    End If

                End Using
            ElseIf MyListCx(i).Access_Plugin.ToUpper = Ctes.PLUGIN_CX_COLLAB Then
                ' This branch gives the generic configuration fields other meanings. Server
                ' carries the scope, Catalog holds "clientId;clientSecret", and Path_Sentence
                ' holds "tenant;urlToContact;serviceId;contactListId". The three other fields map
                ' directly.
                Using plug_Collab As New evveLix.PluginCollab
                    Dim res As CX_Collab_Info
                    Dim localdescription = New PluginCollab.CX_DESCRIPTION With {
                        .URI = MyListCx(i).Ws_Addr,
                        .Collab_username = MyListCx(i).Cx_User,
                        .Collab_password = MyListCx(i).Cx_Pwd,
                        .Collab_scope = MyListCx(i).Server
                    }
                    ' If Catalog has fewer than two ";"-separated parts, details(1) throws
                    ' IndexOutOfRangeException. Nothing here catches it, so the whole call fails
                    ' and no status lines are returned for any entry.
                    Dim details As String() = Split(MyListCx(i).Catalog, ";")
                    localdescription.Collab_client_id = details(0)
                    localdescription.Collab_client_secret = details(1)
                    ' TENANT, Url_To_Contact,ServiceID , ContactListID as path sentence
                    Dim pathSentence As String() = Split(MyListCx(i).Path_Sentence, ";")
                    localdescription.Collab_tenant = pathSentence(0)
                    localdescription.Collab_Url_To_Contact = pathSentence(1)
                    ' Val reads the leading number and ignores the rest, and CInt then converts
                    ' it. Path_Sentence "t1;u;12;34x" gives tenant "t1", url "u", ServiceID 12 and
                    ' ContactListID 34. An empty or non-numeric part gives 0, and fewer than four
                    ' parts throws the same way as the Catalog split.
                    localdescription.Collab_ServiceID = CInt(Val(pathSentence(2)))
                    localdescription.Collab_ContactListID = CInt(Val(pathSentence(3)))
                    res = plug_Collab.InitCX(localdescription)
                    res.Designation = MyListCx(i).Designation
                    res.Plugin = Ctes.PLUGIN_CX_COLLAB
                    If res.ErrorCode = String.Empty Then
                        Dim thearray As New ArrayList
                        thearray.Add(res.Plugin)
                        thearray.Add(res)
                        Application(MyListCx(i).Guid_Cx & Session.SessionID) = thearray
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <NB_TABLES>" & res.Tables.ToString() & "</NB_TABLES><NB_VIEWS>" & res.Views.ToString() & "</NB_VIEWS> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>OK</STATUS> ")
                    Else
                        res.ErrorMessage = TextHelper.CleanMessage(res.ErrorMessage)
                        liste.Add("<CX>" & res.Designation & "</CX> <PLUGIN> : " & res.Plugin & "</PLUGIN> <ERROR_CODE>" & res.ErrorCode & "</ERROR_CODE> <ERROR_MESSAGE>" & res.ErrorMessage & "</ERROR_MESSAGE> <GUID> :" & MyListCx(i).Guid_Cx & Session.SessionID & "</GUID> <STATUS>KO</STATUS> ")
                    End If

                End Using
            End If
        Next


        ' Builds the JSON array by hand. Two lines A and B give [ { "Content" : "A" },{ "Content"
        ' : "B" }], and no lines give "[ ]". The comma is skipped after the last index, so there
        ' is never a trailing comma.
        Dim updatelab As String = "[ "
        For C As Integer = 0 To liste.Count - 1
            updatelab += "{ ""Content"" : """ + liste.Item(C) + """ }"
            If C <> liste.Count - 1 Then
                updatelab += ","
            End If
        Next
        updatelab += "]"

        Return updatelab

    End Function

    ''' <summary>
    ''' Returns the schema JSON for the connection stored under token. The Nothing test comes first,
    ''' so an unknown token returns INVALID_SESSION_PARAMETER before element 0 is indexed. Dispatch
    ''' then uses the Plugin property of the stored info object, element 1, reached by late binding.
    ''' Each branch creates a fresh plugin instance, disposes it through Using, and passes it the
    ''' stored info object.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetDBSchematic(token As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("GetDBSchematic:" & token)
        ' This test covers tokens that were never created, connections whose InitExterne failed,
        ' and tokens cleared by removeApplicationKey.
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            ' The property is read late-bound, so element 1 must expose Plugin. All five
            ' InitExterne branches store info objects whose Plugin was set to the matching
            ' constant.
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.GetDBSchematic(Application(token)(1))
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        ' On failure, the cleaned plugin message goes into the ErrorCode field and
                        ' ErrorMessage stays empty. Readable text therefore arrives in ErrorCode,
                        ' a layout repeated by every plugin-failure answer below.
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.GetDBSchematic(Application(token)(1))
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Using NIXXIS As New evveLix.PluginNIXXIS
                    Dim theresult3 As QueryAnswer
                    theresult3 = NIXXIS.GetDBSchematic(Application(token)(1))
                    If theresult3.ErrorCode = String.Empty Then
                        Return theresult3.JsonContent
                    ElseIf ((theresult3.ErrorCode <> String.Empty) And (theresult3.JsonContent <> Ctes.NOT_IMPLEMENTED)) Then
                        MyLog.Debug("GetDBSchematic Result Error Code:" & theresult3.ErrorMessage)
                        Return theresult3.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult3.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Using ICR As New evveLix.PluginICR
                    Dim Theresult As QueryAnswer
                    Theresult = ICR.GetDBSchematic(Application(token)(1))
                    If Theresult.ErrorCode = String.Empty Then
                        Return Theresult.JsonContent
                    ElseIf ((Theresult.ErrorCode <> String.Empty) And (Theresult.JsonContent <> Ctes.NOT_IMPLEMENTED)) Then
                        MyLog.Debug("GetDBSchematic Result Error Code:" & Theresult.ErrorMessage)
                        Return Theresult.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(Theresult.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_COLLAB Then
                Using Collab As New evveLix.PluginCollab
                    Dim theresultC As QueryAnswer
                    theresultC = Collab.GetDBSchematic(Application(token)(1))
                    If theresultC.ErrorCode = String.Empty Then
                        Return theresultC.JsonContent
                    ElseIf ((theresultC.ErrorCode <> String.Empty) And (theresultC.JsonContent <> Ctes.NOT_IMPLEMENTED)) Then
                        MyLog.Debug("GetDBSchematic Result Error Code:" & theresultC.ErrorMessage)
                        Return theresultC.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresultC.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            Else
                ' Any stored plugin value outside the five constants reaches this answer.
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If

    End Function
    ''' <summary>
    ''' Lists the tables of the stored connection. Only SQL and MySQL connections run a query.
    ''' PLUGIN_CX_NIXXIS and PLUGIN_CX_ICR get NOT_IMPLEMENTED, and every other stored plugin,
    ''' PLUGIN_CX_COLLAB included, reaches the final PLUGIN_NOT_SUPPORTED answer. The token checks
    ''' work as in GetDBSchematic.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetListTable(token As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("GetListTable:" & token)
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.GetListTable(Application(token)(1))
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.GetListTable(Application(token)(1))
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                ' The NOT_IMPLEMENTED constant sits in ErrorCode, so a caller can tell a known
                ' plugin without this feature apart from an unknown plugin.
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If

    End Function

    ''' <summary>
    ''' Lists the columns of Table_Name for the stored connection. The table name is checked before
    ''' the token, so a missing name returns MISSING_PARAMETER even when the token is invalid. The
    ''' name is forwarded to the plugin unchanged, and plugin dispatch matches GetListTable.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetListColumns(token As String, Table_Name As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("GetListColumn:" & token)
        If String.IsNullOrEmpty(Table_Name) Or String.IsNullOrEmpty(Table_Name) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.GetListColumns(Application(token)(1), Table_Name)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.GetListColumns(Application(token)(1), Table_Name)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Same checks and dispatch as GetListColumns, with one difference. PLUGIN_CX_COLLAB has its
    ''' own branch returning NOT_IMPLEMENTED with a distinct message instead of
    ''' PLUGIN_NOT_SUPPORTED, so a caller can tell from the message alone that this plugin handles
    ''' the feature elsewhere.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetListPrimaryColumns(token As String, Table_Name As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("GetListPrimaryColumns:" & token)
        If String.IsNullOrEmpty(Table_Name) Or String.IsNullOrEmpty(Table_Name) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.GetListPrimaryColumns(Application(token)(1), Table_Name)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.GetListPrimaryColumns(Application(token)(1), Table_Name)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """, ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_COLLAB Then
                ' this fonctionnality done on external Plugin
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""UI should avoid" & """ }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the row count of Table_Name from the plugin's JSON. PLUGIN_CX_ICR answers
    ''' NOT_AVAILABLE, a different code from the NOT_IMPLEMENTED used for PLUGIN_CX_NIXXIS.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetNbRows(token As String, Table_Name As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("GetNbRows:" & token)
        If String.IsNullOrEmpty(Table_Name) Or String.IsNullOrEmpty(Table_Name) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.GetNbRows(Application(token)(1), Table_Name)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.GetNbRows(Application(token)(1), Table_Name)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_AVAILABLE & """, ""ErrorMessage"" : ""Not available"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds a table through the SQL or MySQL plugin. Only TableName is checked for emptiness.
    ''' TableType is forwarded as given, even when empty, and its meaning is left to the plugin.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function AddTable(token As String, TableName As String, TableType As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("AddTable:" & token)
        If String.IsNullOrEmpty(TableName) Or String.IsNullOrEmpty(TableName) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.AddTable(Application(token)(1), TableName, TableType)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.AddTable(Application(token)(1), TableName, TableType)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates a table with its columns in one call. Both NewTableName and Fields must be
    ''' non-empty, and the format of Fields is whatever the plugin's CreateFullTable parses. There
    ''' are no branches for PLUGIN_CX_ICR or PLUGIN_CX_COLLAB, so those connections get
    ''' PLUGIN_NOT_SUPPORTED.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function CreateFullTable(token As String, NewTableName As String, Fields As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("CreateFullTable:" & token)
        If String.IsNullOrEmpty(NewTableName) Or String.IsNullOrEmpty(NewTableName) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If String.IsNullOrEmpty(Fields) Or String.IsNullOrEmpty(Fields) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.CreateFullTable(Application(token)(1), NewTableName, Fields)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.CreateFullTable(Application(token)(1), NewTableName, Fields)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Drops TableName through the SQL or MySQL plugin, with the same validation order and the same
    ''' plugin coverage as CreateFullTable.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function DelTable(token As String, TableName As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("DelTable:" & token)
        If String.IsNullOrEmpty(TableName) Or String.IsNullOrEmpty(TableName) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.DelTable(Application(token)(1), TableName)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.DelTable(Application(token)(1), TableName)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Changes the columns of TableName as described by the Columns text. Both values must be
    ''' non-empty, the Columns format is defined by the plugin, and plugin coverage matches
    ''' CreateFullTable.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function UpdateColumns(token As String, TableName As String, Columns As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("UpdateColumns:" & token)
        If String.IsNullOrEmpty(TableName) Or String.IsNullOrEmpty(TableName) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If String.IsNullOrEmpty(Columns) Or String.IsNullOrEmpty(Columns) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.UpdateColumns(Application(token)(1), TableName, Columns)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.UpdateColumns(Application(token)(1), TableName, Columns)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Checks a SQL script and, depending on Exec, runs it through the SQL or MySQL plugin. Script
    ''' must be non-empty, and the Exec flag is forwarded unchanged.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function CheckExecSqlScript(token As String, Script As String, Exec As Boolean) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("CheckSqlRequest:" & token)
        If String.IsNullOrEmpty(Script) Or String.IsNullOrEmpty(Script) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If String.IsNullOrEmpty(CStr(Exec)) Or String.IsNullOrEmpty(CStr(Exec)) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.CheckExecSqlScript(Application(token)(1), Script, Exec)
                    If theresult1.ErrorCode = String.Empty Then
                        ' The plugin's JsonContent is replaced with NO_JSON_CONTENT, so a
                        ' successful call only signals success. Detail reaches the caller only on
                        ' failure.
                        theresult1.JsonContent = Ctes.NO_JSON_CONTENT
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.CheckExecSqlScript(Application(token)(1), Script, Exec)
                    If theresult2.ErrorCode = String.Empty Then
                        theresult2.JsonContent = Ctes.NO_JSON_CONTENT
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs Request through the SQL or MySQL plugin and returns the plugin's JSON unchanged.
    ''' Request and RequestType must both be non-empty. RequestType and nolimit are forwarded as
    ''' given, and the plugin decides how they shape the query and the size of its result.
    ''' PLUGIN_CX_ICR answers NOT_AVAILABLE, and PLUGIN_CX_NIXXIS answers NOT_IMPLEMENTED.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function ExecSqlRequest(token As String, Request As String, RequestType As String, nolimit As Boolean) As String

        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("ExecSqlRequest:" & token)
        If String.IsNullOrEmpty(Request) Or String.IsNullOrEmpty(Request) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If String.IsNullOrEmpty(RequestType) Or String.IsNullOrEmpty(RequestType) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.ExecSqlRequest(Application(token)(1), Request, RequestType, nolimit)
                    If theresult1.ErrorCode = String.Empty Then
                        Return theresult1.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.ExecSqlRequest(Application(token)(1), Request, RequestType, nolimit)
                    If theresult2.ErrorCode = String.Empty Then
                        Return theresult2.JsonContent
                    Else
                        Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                    End If
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Return "{ ""ErrorCode"" : """ & Ctes.NOT_AVAILABLE & """, ""ErrorMessage"" : ""Not Available"" }"
            Else
                Return "{ ""ErrorCode"" : ""PLUGIN_NOT_SUPPORTED"", ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
            End If
        End If

    End Function

    ''' <summary>
    ''' Unlike the other data methods, this returns a QueryAnswer object, serialized by the
    ''' web-service layer, instead of a hand-built JSON string. Validation failures fill ErrorCode
    ''' and ErrorMessage from the Ctes constants. SQL and MySQL answers are returned exactly as the
    ''' plugin produced them, success or failure. The paging values from and size are forwarded as
    ''' strings without any check.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function getFullCSV(token As String, Table As String, RequestType As String, from As String, size As String) As QueryAnswer

        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("getTotalCSV:" & token)
        Dim Answer As New QueryAnswer
        If String.IsNullOrEmpty(Table) Or String.IsNullOrEmpty(Table) Then
            Answer.ErrorCode = Ctes.MISSING_PARAMETER
            Answer.ErrorMessage = Ctes.MISSING_PARAMETER_MSG
            Return Answer
        End If
        If String.IsNullOrEmpty(RequestType) Or String.IsNullOrEmpty(RequestType) Then
            Answer.ErrorCode = Ctes.MISSING_PARAMETER
            Answer.ErrorMessage = Ctes.MISSING_PARAMETER_MSG
            Return Answer
        End If
        If Application(token) Is Nothing Then
            Answer.ErrorCode = Ctes.INVALID_SESSION_PARAMETER
            Answer.ErrorMessage = Ctes.INVALID_SESSION_PARAMETER_MSG
            Return Answer
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Answer.ErrorCode = Ctes.MISSING_EXT_PARAMETER
            Answer.ErrorMessage = Ctes.MISSING_EXT_PARAMETER_MSG
            Return Answer
        Else
            Dim thePluginInName As String = Application(token)(1).Plugin
            If thePluginInName = Ctes.PLUGIN_CX_SQL Then
                Using MySQL As New evveLix.PluginSQL
                    Dim theresult1 As QueryAnswer
                    theresult1 = MySQL.getFullCSV(Application(token)(1), Table, RequestType, from, size)
                    Return theresult1
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
                Using MYSQL As New evveLix.PluginMySQL
                    Dim theresult2 As QueryAnswer
                    theresult2 = MYSQL.getFullCSV(Application(token)(1), Table, RequestType, from, size)
                    Return theresult2
                End Using
            ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
                Answer.ErrorCode = Ctes.NOT_IMPLEMENTED
                Answer.ErrorMessage = Ctes.NOT_IMPLEMENTED_MSG
                Return Answer
            ElseIf thePluginInName = Ctes.PLUGIN_CX_ICR Then
                Answer.ErrorCode = Ctes.NOT_IMPLEMENTED
                Answer.ErrorMessage = Ctes.NOT_IMPLEMENTED_MSG
                Return Answer
            Else
                ' An unrecognised plugin returns the fresh Answer with no fields set by this
                ' method.
                Return Answer

            End If
        End If

    End Function


    ''' <summary>
    ''' Imports the uploaded file FileName from Download_Rubrique/&lt;Guid_Company&gt;/ into
    ''' TableName. The checks run in this order: table name, company, token, path containment, file
    ''' existence, and then plugin dispatch. Match, Separator and Header are forwarded to the plugin
    ''' together with the full file path. An empty FileName makes fname equal to the company folder
    ''' itself, which passes containment but fails File.Exists.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function InsertData(token As String, TableName As String, Match As String, FileName As String, Separator As String, Header As Boolean, Guid_Company As String) As String
        Dim MyLog As ILog = LogManager.GetLogger("InstallLogger")
        MyLog.Debug("InsertData:" & token)
        If String.IsNullOrEmpty(TableName) Or String.IsNullOrEmpty(TableName) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If String.IsNullOrEmpty(Guid_Company) Or String.IsNullOrEmpty(Guid_Company) Then
            Return "{ ""ErrorCode"" : ""MISSING_PARAMETER"", ""ErrorMessage"" : ""Missing parameter"" }"
        End If
        If Application(token) Is Nothing Then
            Return "{ ""ErrorCode"" : ""INVALID_SESSION_PARAMETER"", ""ErrorMessage"" : ""Invalid session parameter"" }"
        End If
        If Application(token)(0) = String.Empty Then ' empty ? then atomic request per REST
            Return "{ ""ErrorCode"" : ""MISSING_EXT_PARAMETER"", ""ErrorMessage"" : ""Missing neccessary information on Rest API"" }"
        End If

        ' check file here
        Dim companyFolder As String = Server.MapPath("~/") + "Download_Rubrique/" + Guid_Company + "/"
        Dim fname = companyFolder + FileName
        ' Two containment checks are needed. The company folder must lie inside Download_Rubrique,
        ' and the file must lie inside the company folder. For example, Guid_Company "..\x"
        ' resolves outside the root, and FileName "..\g2\data.csv" resolves into a sibling company
        ' folder, so both are refused. Both refusals report FILE_NOT_EXIST, the same answer as a
        ' missing file.
        If Not IsUnderFolder(Server.MapPath("~/") + "Download_Rubrique/", companyFolder) OrElse Not IsUnderFolder(companyFolder, fname) Then
            MyLog.Error("file name does not exist !")
            Return "{ ""ErrorCode"" : ""FILE_NOT_EXIST"", ""ErrorMessage"" : ""File name does not exist"" }"
        End If
        If Not File.Exists(fname) Then
            MyLog.Error("file name does not exist !")
            Return "{ ""ErrorCode"" : ""FILE_NOT_EXIST"", ""ErrorMessage"" : ""File name does not exist"" }"
        End If

        Dim command As MySqlCommand
        ' Unlike the other methods, dispatch is not nested in an Else, because every earlier check
        ' returns before this point.
        Dim thePluginInName As String = Application(token)(1).Plugin
        If thePluginInName = Ctes.PLUGIN_CX_SQL Then
            Using MySQL As New evveLix.PluginSQL
                Dim theresult1 As QueryAnswer
                theresult1 = MySQL.InsertData(Application(token)(1), TableName, Match, Separator, Header, Guid_Company, fname)
                If theresult1.ErrorCode = String.Empty Then
                    Return theresult1.JsonContent
                Else
                    Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult1.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                End If
            End Using
        ElseIf thePluginInName = Ctes.PLUGIN_CX_MYSQL Then
            Using MYSQL As New evveLix.PluginMySQL
                ' Before a MySQL import, a separate connection to the back database named by
                ' KEY_BACK_DB runs two SET statements that raise the net read and write timeouts.
                ' The empty Catch swallows any failure, so the import runs whether or not this
                ' step succeeds.
                Dim conn As MySqlConnection = New MySqlConnection(ConfigurationManager.AppSettings(Ctes.KEY_BACK_DB))
                command = New MySqlCommand("set net_write_timeout=99999; set net_read_timeout=99999;", conn)
                Using command
                    Try
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()
                    Catch
                    End Try
                End Using
                ' The connection is outside any Using block, so it is disposed here explicitly.
                ' The Using block above disposes only the command.
                conn.Dispose()
                Dim theresult2 As QueryAnswer
                theresult2 = MYSQL.InsertData(Application(token)(1), TableName, Match, Separator, Header, Guid_Company, fname)
                If theresult2.ErrorCode = String.Empty Then
                    Return theresult2.JsonContent
                Else
                    Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(theresult2.ErrorMessage) & """ , ""ErrorMessage"" : """" }"
                End If
            End Using
        ElseIf thePluginInName = Ctes.PLUGIN_CX_NIXXIS Then
            Return "{ ""ErrorCode"" : """ & Ctes.NOT_IMPLEMENTED & """, ""ErrorMessage"" : ""Not implemented"" }"
        Else
            ' PLUGIN_CX_ICR and PLUGIN_CX_COLLAB connections land here.
            Return "{ ""ErrorCode"" : """ & Ctes.PLUGIN_NOT_SUPPORTED & """, ""ErrorMessage"" : ""Plugin is not supported yet !"" }"
        End If
    End Function


    ''' <summary>
    ''' Tells whether candidate resolves to a path inside baseFolder. Both paths go through
    ''' Path.GetFullPath, so ".." segments are resolved before the comparison. The base is given
    ''' exactly one trailing separator, which means "C:\s\Download_RubriqueX\f" does not match base
    ''' "C:\s\Download_Rubrique". The comparison ignores case ordinally. A candidate equal to the
    ''' base passes only if it also ends in a separator, as the callers' folder paths do.
    ''' </summary>
    Friend Shared Function IsUnderFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return Path.GetFullPath(candidate).StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on null, empty or malformed paths. Returning False here makes
            ' such input count as outside, so callers refuse it.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests a SQL Server connection string by opening it with ";Connection Timeout=5" appended. It
    ''' returns an empty string on success. On failure it logs the exception and returns its message
    ''' with CRLF turned into "%0D%0A", so the text stays on one line.
    ''' </summary>
    Public Function CheckCX(ByVal MyCX As String, ByVal Plugin As CxConfiguration) As String
        Dim connection As New System.Data.SqlClient.SqlConnection
        connection.ConnectionString = MyCX & ";Connection Timeout=5"
        Try
            connection.Open()
        Catch ex As Exception
            log4net.LogManager.GetLogger("InstallLogger").Error("Error with CheckCX:" & ex.Message, ex)
            Return Replace(ex.Message, vbCrLf, "%0D%0A")
        Finally
            ' Finally disposes the connection on both paths, including after the early Return in
            ' the Catch.
            connection.Dispose()
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Serializes a DataTable as a JSON array with one object per row, mapping column name to
    ''' value. Tables above 1000 rows are first cut down to rows 0–999 in place, so the caller's
    ''' table is changed too. MaxJsonLength is raised to Int32.MaxValue so that a large result does
    ''' not hit the serializer's default length limit.
    ''' </summary>
    Public Function GetJson(ByVal dt As DataTable) As String
        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer()
        serializer.MaxJsonLength = Int32.MaxValue
        If dt.Rows.Count > 1000 Then
            Try
                ' Each pass removes the row at index 1000, which after every removal holds the
                ' next surplus row. With 1500 rows, i runs from 1000 to 1499, 500 passes, leaving
                ' exactly 1000 rows. Any exception stops the trimming silently, and serialization
                ' goes on with whatever rows remain.
                For i As Long = 1000 To dt.Rows.Count - 1
                    dt.Rows.RemoveAt(1000)
                Next
            Catch ex As Exception

            End Try
        End If
        Dim jsonString = serializer.Serialize(
            From dr As DataRow In dt.Rows
            Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(dc) dc.ColumnName, Function(dc) dr(dc)))
        Return jsonString
    End Function


    ''' <summary>
    ''' Does nothing but return an empty string. Being session-enabled, a call still counts as a
    ''' request in the caller's session.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function keepAlive() As String
        Try
            Return ""
        Catch ex As Exception
            Return "KO"
        End Try
    End Function

    ''' <summary>
    ''' Clears the Application entry for a token created by InitExterne. The entry then reads as
    ''' Nothing, which every token-taking method treats as INVALID_SESSION_PARAMETER. It returns
    ''' True whether or not the key existed.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function removeApplicationKey(ByVal KEY As String) As Boolean
        Application.Contents(KEY) = Nothing
        Return True
    End Function


    ''' <summary>
    ''' Lists the .rtv files in Download_Rubrique/&lt;Guid_Company&gt;/Statistics/ as {"result":
    ''' [...]}. Each item gives Name, a public URL, Size in bytes, Creation (the last write time in
    ''' the server's default format) and a line count, all as JSON strings. With no matching files
    ''' the answer is { "result" : [] }. Any exception becomes an error object instead.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetFilesStatisticsList(ByVal Guid_Company As String) As String
        Try
            ' The public URL is built from the request's scheme, host and port followed by the
            ' application path, so links point at the host the caller used.
            Dim URL_Front As String = Context.Request.Url.GetLeftPart(UriPartial.Authority) + Context.Request.ApplicationPath + "/Download_Rubrique/" + Guid_Company
            ' A Guid_Company such as "..\x" resolves outside Download_Rubrique and is refused
            ' before any folder is created or read.
            If Not IsUnderFolder(Server.MapPath("~/") + "Download_Rubrique/", Server.MapPath("~/") + "Download_Rubrique/" + Guid_Company + "/Statistics/") Then
                Return "{ ""ErrorCode"" : ""FILE_NOT_EXIST"" , ""ErrorMessage"" : """" }"
            End If
            TextHelper.CreateFolder(Server.MapPath("~/") + "Download_Rubrique/" + Guid_Company + "/Statistics/")
            Dim rootDirectory As New DirectoryInfo(Server.MapPath("~/") & "Download_Rubrique/" & Guid_Company & "/Statistics/")
            Dim myFiles As System.IO.FileInfo() = rootDirectory.GetFiles
            Dim content = "{ ""result"" : ["
            Dim res As String = ""
            For Each fileinfo As FileInfo In myFiles

                Dim size As Long = fileinfo.Length
                Dim creation As String = fileinfo.LastWriteTime.ToString
                ' ReadAllLines loads each file in the folder in full to count its lines, and this
                ' happens before the extension test. A file containing "a\r\nb\r\n" counts 2.
                Dim lineCount As Integer = System.IO.File.ReadAllLines(fileinfo.FullName).Length

                ' Lower-casing the extension means ".RTV" files are listed as well.
                If fileinfo.Extension.ToLower = ".rtv" Then
                    res += "{""Name"": """ + fileinfo.Name.ToString + """, ""Path"" : """ + URL_Front + "/Statistics/" + fileinfo.Name.ToString() + """, ""Size"" : """ + size.ToString + """, ""Creation"" : """ + creation + """, ""lines"" : """ + lineCount.ToString + """},"
                End If
            Next
            If res <> String.Empty Then
                ' Mid is 1-based, so this keeps every character except the last, dropping the
                ' trailing comma: "{…},{…}," becomes "{…},{…}". The If skips the cut when no file
                ' matched, which leaves the empty array intact.
                res = Mid(res, 1, res.Length - 1) ' removing last comma
            End If
            content += res + "] }"
            Erase myFiles
            rootDirectory = Nothing
            Return content
        Catch ex As Exception
            ' The physical application root is removed from the exception text, so the message
            ' carries relative paths only.
            Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(ex.Message.Replace(Server.MapPath("~/"), "")) & """ , ""ErrorMessage"" : """" }"
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of Statistics/&lt;FileName&gt;.rtv, with FileName given without its
    ''' extension. Each line has its double quotes escaped as \" and is followed by ", - ", and the
    ''' text closes with " }". For lines x and y"z the result is { "Result" : [ x, - y\"z, -  }.
    ''' Only double quotes are escaped.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function GetFilesStatistics(ByVal Guid_Company As String, ByVal FileName As String) As String
        Dim Content As String = "{ ""Result"" : [ "
        Try
            Dim statsFolder As String = Server.MapPath("~/") & "Download_Rubrique/" & Guid_Company & "/Statistics/"
            Dim statsFile As String = statsFolder & FileName & ".rtv"
            ' Paths outside the company's Statistics folder return FILE_NOT_EXIST. A missing file
            ' inside it makes OpenText throw instead, and the Catch turns that into an error
            ' object carrying the cleaned message.
            If Not IsUnderFolder(Server.MapPath("~/") & "Download_Rubrique/", statsFolder) OrElse Not IsUnderFolder(statsFolder, statsFile) Then
                Return "{ ""ErrorCode"" : ""FILE_NOT_EXIST"" , ""ErrorMessage"" : """" }"
            End If
            Using sr As StreamReader = File.OpenText(statsFile)
                ' Peek returns -1 at end of stream, so an empty file gives { "Result" : [  }.
                While sr.Peek() >= 0
                    Dim line As String = sr.ReadLine()
                    Content += line.Replace("""", "\""") + ", - "
                End While
                Content += " }"
            End Using
        Catch ex As Exception
            Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(ex.Message) & """ , ""ErrorMessage"" : """" }"
        End Try
        Return Content
    End Function

    ''' <summary>
    ''' Deletes Statistics/&lt;FileName&gt;.rtv under the same path rules as GetFilesStatistics and
    ''' returns {"Result":"OK"} on success.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function DeleteFilesStatistics(ByVal Guid_Company As String, ByVal FileName As String) As String
        Try
            Dim statsFolder As String = Server.MapPath("~/") & "Download_Rubrique/" & Guid_Company & "/Statistics/"
            Dim statsFile As String = statsFolder & FileName & ".rtv"
            If Not IsUnderFolder(Server.MapPath("~/") & "Download_Rubrique/", statsFolder) OrElse Not IsUnderFolder(statsFolder, statsFile) Then
                Return "{ ""ErrorCode"" : ""FILE_NOT_EXIST"" , ""ErrorMessage"" : """" }"
            End If
            ' File.Delete does not throw for a missing file in an existing folder, so that case
            ' still returns OK. A missing Statistics folder throws DirectoryNotFoundException,
            ' which comes back as an error object.
            File.Delete(statsFile)

        Catch ex As Exception
            Return "{ ""ErrorCode"" : """ & TextHelper.CleanMessage(ex.Message) & """ , ""ErrorMessage"" : """" }"
        End Try
        Return "{ ""Result"" : ""OK"" }"
    End Function

End Class
