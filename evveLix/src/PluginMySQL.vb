Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Directory
Imports System.Text.Encoding
Imports System.Text.RegularExpressions
Imports MySql.Data
Imports MySql.Data.Types
Imports MySql.Data.MySqlClient
Imports System.Threading
Imports log4net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization

''' <summary>
''' Wraps one MySQL server for the rest of the program. InitCX turns a CX_DESCRIPTION into a
''' CX_MySQL_Info, and every other public method takes that object, opens its own connection from
''' CX.ConnectionString, and returns a QueryAnswer. Most methods catch their own exceptions and
''' report them through a numeric ErrorCode string and an "Error:&lt;code&gt;&gt;message"
''' ErrorMessage rather than throwing. Callers therefore check ErrorCode before reading JsonContent.
''' Connections are created per call, so the class keeps no connection state between calls.
''' </summary>
Public Class PluginMySQL
    Implements IDisposable


    ''' <summary>
    ''' The only instance field; it stops the Dispose pattern from running its body twice. The class
    ''' owns no connection or other resource between calls, so disposing only flips this flag.
    ''' </summary>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Standard IDisposable entry point. It calls the overridable overload with True and tells the
    ''' GC that no finalizer work remains for this instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' A subclass can override this to release its own resources. It should call this base version
    ''' so the flag is still set. A second call returns at once.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If (Me.disposed) Then
            Return
        End If
        Me.disposed = True
    End Sub

#Region "Structures PluginMySQL"
    ''' <summary>
    ''' Raw connection inputs supplied by a caller and consumed only by InitCX. Every field starts
    ''' as an empty string, so a partly filled instance still concatenates into a connection string
    ''' without null checks.
    ''' </summary>
    <Serializable>
    Public Class CX_DESCRIPTION
        Public Server As String = String.Empty
        Public Catalog As String = String.Empty
        Public Cx_User As String = String.Empty
        Public Cx_Pwd As String = String.Empty

        ''' <summary>
        ''' Lets callers or serialisers build an empty instance and assign the fields afterwards.
        ''' </summary>
        Public Sub New()
        End Sub 'New

        ''' <summary>
        ''' Copies the four arguments unchanged. No trimming or validation happens here, so a value
        ''' containing ";" would add an extra segment to the connection string InitCX builds.
        ''' </summary>
        Public Sub New(ByVal Me_Server As String, ByVal Me_Catalog As String, ByVal Me_Cx_User As String, ByVal Me_Cx_Pwd As String)
            With Me
                .Server = Me_Server
                .Catalog = Me_Catalog
                .Cx_User = Me_Cx_User
                .Cx_Pwd = Me_Cx_Pwd
            End With
        End Sub 'New

    End Class

    ''' <summary>
    ''' Output of InitCX and the input to every other method. ConnectionString is the only field the
    ''' other methods read. Tables and Views hold the counts taken at init time, and an empty
    ''' ErrorCode means the init succeeded.
    ''' </summary>
    <Serializable>
    Public Class CX_MySQL_Info
        Public Designation As String = String.Empty
        Public ConnectionString As String = String.Empty
        ''' <summary>
        ''' Defaults to "MySQL" so an instance created through the parameterless constructor still
        ''' names its plugin.
        ''' </summary>
        Public Plugin As String = "MySQL"
        Public Tables As Integer = 0
        Public Views As Integer = 0
        Public ErrorCode As String = String.Empty
        Public ErrorMessage As String = String.Empty

        Public Sub New()
        End Sub 'New

        ''' <summary>
        ''' Full constructor for callers that already hold every value. Nothing is checked here; the
        ''' other methods use ConnectionString as it is given.
        ''' </summary>
        Public Sub New(ByVal Me_Designation As String, ByVal Me_ConnectionString As String, ByVal Me_Plugin As String, ByVal Me_Tables As Integer, ByVal Me_Views As Integer, ByVal Me_ErrorCode As String, ByVal Me_ErrorMessage As String)
            With Me

                .Designation = Me_Designation
                .ConnectionString = Me_ConnectionString
                .Plugin = Me_Plugin
                .Tables = Me_Tables
                .Views = Me_Views
                .ErrorCode = Me_ErrorCode
                .ErrorMessage = Me_ErrorMessage
            End With
        End Sub 'New

    End Class

#End Region

#Region "Info Catalog MySQL / Schematic Tables"
    ''' <summary>
    ''' Builds the connection string, checks that it can connect, then counts the catalog's base
    ''' tables and views. Any failure is returned inside the result object instead of being thrown.
    ''' With Server "db1", Catalog "shop", user "u" and password "p", the string is
    ''' "Database=shop;Host=db1;User Id=u;Password=p;".
    ''' </summary>
    Public Function InitCX(ByVal aCX As CX_DESCRIPTION) As PluginMySQL.CX_MySQL_Info
        Dim CX As New CX_MySQL_Info
        Dim Request As String

        With CX
            ' The Database segment is placed first and every segment ends in ";". GetListTable
            ' cuts the catalog name at the next ";", so it depends on that trailing separator.
            .ConnectionString = "Database=" & aCX.Catalog & ";" &
        "Host=" & aCX.Server & ";" &
        "User Id=" & aCX.Cx_User & ";" &
        "Password=" & aCX.Cx_Pwd & ";"
        End With
        'V9.2.2.4


        Using mcx As New MySqlConnection
            ' This first connection only proves that the credentials work. It is disposed by the
            ' Using block before any query runs. On failure, code 1009 is returned with Tables and
            ' Views still 0.
            mcx.ConnectionString = CX.ConnectionString
            Try
                mcx.Open()
            Catch ex As Exception
                CX.ErrorCode = "1009"
                CX.ErrorMessage = "Error:" & CX.ErrorCode & ">" & ex.Message
                Return CX
            End Try
        End Using

        ' Collec is created here but never read afterwards.
        Request = String.Empty
        Dim Collec As New ArrayList


        ' This connection is never opened explicitly. MySqlDataAdapter.Fill opens a closed
        ' connection itself and closes it again after each fill.
        Using CXMySQL As New MySqlConnection
            Try

                Dim mydatatable As New DataTable
                Dim myAdapter As New MySqlDataAdapter
                ' information_schema.tables lists both tables and views, so the table_type filter
                ' keeps only real tables of this catalog.
                Request = "SELECT COUNT(*) as Tables FROM information_schema.tables WHERE table_type = 'BASE TABLE' AND table_schema='" & aCX.Catalog & "'"
                Request = DataHelpers.CollapseWhitespace(Request)

                CXMySQL.ConnectionString = CX.ConnectionString 'Connexion Cx
                myAdapter = New MySqlDataAdapter(Request, CXMySQL)
                myAdapter.Fill(mydatatable)
                ' A COUNT(*) with no GROUP BY returns exactly one row, so this branch runs
                ' whenever the query succeeds. CInt narrows the server's 64-bit count.
                If mydatatable.Rows.Count > 0 Then
                    CX.Tables = CInt(mydatatable.Rows(0).Item("Tables"))

                End If

                ' Same query with table_type 'VIEW', giving the number of views in the same
                ' schema.
                Request = "SELECT COUNT(*) as Views FROM information_schema.tables WHERE table_type = 'VIEW' AND table_schema='" & aCX.Catalog & "'"
                Request = DataHelpers.CollapseWhitespace(Request)
                ' A fresh DataTable is needed so the "Views" column is read from a clean table,
                ' not added beside the earlier "Tables" result.
                mydatatable = New DataTable
                myAdapter = New MySqlDataAdapter(Request, CXMySQL)
                myAdapter.Fill(mydatatable)
                If mydatatable.Rows.Count > 0 Then
                    CX.Views = CInt(mydatatable.Rows(0).Item("Views"))
                End If


            Catch ex As Exception
                ' Code 1018 covers a failure in either count. If only the view count fails, Tables
                ' keeps the value already stored.
                CX.ErrorCode = "1018"
                CX.ErrorMessage = "Error:" & CX.ErrorCode & ">" & ex.Message
                Return CX
            End Try


        End Using

        ' Success is an empty ErrorCode together with the two counts.
        Return CX

    End Function 'InitCX


    ''' <summary>
    ''' GetDBSchematic
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <returns></returns>
    ''' <remarks>Recuperation liste tables</remarks>

    Public Function GetDBSchematic(ByVal CX As CX_MySQL_Info) As QueryAnswer
        ' Returns one row per column of every table in the connection's catalog. The catalog name
        ' is taken back out of the connection string instead of being passed in.
        Dim Answer As New QueryAnswer
        Dim mdtsQuery As New MySqlDataAdapter
        Dim Request As String = String.Empty
        Dim cpos As Integer
        Dim Catalog As String = String.Empty
        Dim CatalogServ As String = String.Empty

        ' InStr is 1-based, and the search runs on a lowercased copy, while Mid cuts the original
        ' so the name keeps its case. Adding 9 skips the nine characters of "database=". For
        ' "Database=shop;Host=h;", cpos is 1 and CatalogServ becomes "shop;Host=h;".
        cpos = InStr(CX.ConnectionString.ToLower(), "database=")
        CatalogServ = Mid(CX.ConnectionString, cpos + 9)

        ' With no ";" after the value, the rest of the string is the catalog name.
        If InStr(CatalogServ, ";") = 0 Then
            'V9.0.3.0 / 1 seule info dans la ChaineString
            Catalog = CatalogServ
        Else
            ' In the example, the ";" is at position 5, so Mid(...,1,4) gives "shop".
            Catalog = Mid(CatalogServ, 1, InStr(CatalogServ, ";") - 1)

        End If

        Try
            ' Gives one row per column with its table, column name and data type, across the whole
            ' catalog.
            Request = "SELECT TABLE_NAME, COLUMN_NAME," & vbCrLf &
                          "DATA_TYPE" & vbCrLf &
                          "FROM information_schema.columns" & vbCrLf &
                          "WHERE Table_schema = '" & Catalog & "'"
            Request = DataHelpers.CollapseWhitespace(Request)

            ' Fill opens and closes this connection by itself, because it is never opened here.
            Dim myDataTable As DataTable = New DataTable
            Dim sqlConx As MySqlConnection
            sqlConx = New MySqlConnection
            sqlConx.ConnectionString = CX.ConnectionString
            mdtsQuery = New MySqlDataAdapter(Request, sqlConx)
            mdtsQuery.Fill(myDataTable)

            Answer.JsonContent = DataHelpers.TableToJsonLimited(myDataTable)
        Catch ex As Exception
            Answer.ErrorCode = "1010"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
            Answer.JsonContent = String.Empty
        Finally
            ' The Finally block disposes the adapter on both the success and the failure path.
            mdtsQuery.Dispose()
        End Try
        Return Answer

    End Function 'GetDBSchematic

    ''' <summary>
    ''' List des Tables
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetListTable(ByVal CX As CX_MySQL_Info) As QueryAnswer
        ' Lists the names of tables and views in the catalog named in the connection string, as
        ' JSON.
        Dim Answer As New QueryAnswer

        Try
            Dim cmd As MySqlCommand
            Dim datareader As MySqlDataAdapter


            Using cn As New MySqlConnection(CX.ConnectionString)

                Dim cs As String = CX.ConnectionString
                ' IndexOf is 0-based, so s points just past "database=". For
                ' "Database=shop;Host=h;", s is 9, l is 13, and the Substring gives "shop". If no
                ' ";" follows the name, l is -1, Substring throws, and the call returns code 1016.
                Dim s As Integer = cs.ToLower.IndexOf("database=") + 9
                Dim l As Integer = cs.IndexOf(";", s)
                Dim Catalog As String = cs.Substring(s, l - s)
                datareader = New MySqlDataAdapter
                ' information_schema.tables includes views, so views appear in this list as well.
                Dim request As String = "SELECT c.TABLE_NAME FROM information_schema.tables c WHERE c.table_schema='" & Catalog & "'"
                cmd = cn.CreateCommand()

                Dim dt As New DataTable
                datareader = New MySqlDataAdapter
                cmd.CommandText = DataHelpers.CollapseWhitespace(request)
                ' The connection is opened explicitly here, so Fill leaves it open. The enclosing
                ' Using closes and disposes it.
                cn.Open()
                datareader.SelectCommand = cmd
                datareader.Fill(dt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(dt)
                dt.Dispose()
                datareader.Dispose()

            End Using

        Catch ex As Exception
            ' Failures return "{}" plus code 1016, so callers can still parse JsonContent as JSON.
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1016"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try


        Return Answer

    End Function 'GetListTable
    ''' <summary>
    ''' Detail des Colonnes d'une Table
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetListColumns(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String) As QueryAnswer
        ' Returns column details for one table, in column order. These are name, type, maximum
        ' length, extra flags, nullability, position and default.
        Dim Answer As New QueryAnswer

        Try
            Dim cmd As MySqlCommand
            Dim datareader As MySqlDataAdapter
            Using cn As New MySqlConnection(CX.ConnectionString)

                ' Splits the connection string into key=value segments. Only a segment with
                ' exactly one "=" is considered, and the key is matched after trimming and without
                ' regard to case. If no database segment is found, Catalog stays empty and the
                ' query matches this table name in every schema.
                Dim ListesParamsConx() As String = CX.ConnectionString.Split(";")
                Dim Catalog As String = String.Empty
                Dim i As Integer
                For i = 0 To ListesParamsConx.Count - 1
                    Dim paramConx() As String = ListesParamsConx(i).Split("=")
                    If paramConx.Count = 2 Then
                        If LTrim(RTrim(paramConx(0))).ToLower() = "database" Then
                            ' Catalog holds a whole extra SQL condition here, not just the schema
                            ' name. It is appended directly after the table-name literal.
                            Catalog = "and c.table_schema='" & paramConx(1) & "'"
                            Exit For
                        End If
                    End If
                Next


                datareader = New MySqlDataAdapter
                ' ORDER BY ordinal_position makes the JSON rows follow the table's defined column
                ' order.
                Dim request As String = "SELECT c.COLUMN_NAME,data_type,character_maximum_length,extra,is_nullable,ordinal_position,column_default " &
                        "FROM information_schema.columns c " &
                        "WHERE c.TABLE_NAME='" & Table_Name & "'" & Catalog & " ORDER BY ordinal_position"

                cmd = cn.CreateCommand()

                Dim dt As New DataTable
                datareader = New MySqlDataAdapter
                cmd.CommandText = DataHelpers.CollapseWhitespace(request)
                cn.Open()
                datareader.SelectCommand = cmd
                datareader.Fill(dt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(dt)
                dt.Dispose()
                datareader.Dispose()

            End Using

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1017"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try


        Return Answer

    End Function 'GetListColumns

    ''' <summary>
    '''  Return : Info colonnes clés primaire d'une table
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetListPrimaryColumns(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String) As QueryAnswer
        ' Returns every information_schema column for the table's primary-key columns. A composite
        ' key yields one row per key column.
        Dim Answer As New QueryAnswer

        Try

            Dim cmd As MySqlCommand
            Dim datareader As MySqlDataAdapter
            'Lecture column primary key

            Using cn As New MySqlConnection(CX.ConnectionString)

                datareader = New MySqlDataAdapter

                ' DATABASE() is the connection's default schema, taken from its Database segment.
                ' That is why this query needs no parsing of the connection string.
                Dim request As String = "SELECT * from information_schema.columns where table_name='" & Table_Name & "' AND column_key='PRI' AND table_schema=DATABASE();"

                cmd = cn.CreateCommand()

                Dim dt As New DataTable
                datareader = New MySqlDataAdapter
                cmd.CommandText = DataHelpers.CollapseWhitespace(request)
                cn.Open()
                datareader.SelectCommand = cmd
                datareader.Fill(dt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(dt)
                dt.Dispose()
                datareader.Dispose()

            End Using

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1019"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try


        Return Answer

    End Function 'GetListPrimaryColumns

    ''' <summary>
    ''' Retourne le nb d'enregistements d'une table
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetNbRows(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String) As QueryAnswer
        ' Returns a single row with one column, nbrows, holding the table's row count.
        Dim Answer As New QueryAnswer

        Try


            Dim cmd As MySqlCommand
            Dim datareader As MySqlDataAdapter

            Using cn As New MySqlConnection(CX.ConnectionString)

                datareader = New MySqlDataAdapter

                ' The table name is wrapped in backticks so it is read as an identifier. A name
                ' that itself contains a backtick is not escaped here, unlike in QuoteIdentifier.
                Dim request As String = "SELECT count(*) as nbrows from `" & Table_Name & "`"
                cmd = cn.CreateCommand()

                Dim dt As New DataTable
                datareader = New MySqlDataAdapter
                cmd.CommandText = DataHelpers.CollapseWhitespace(request)
                cn.Open()
                datareader.SelectCommand = cmd
                datareader.Fill(dt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(dt)
                dt.Dispose()
                datareader.Dispose()

            End Using

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1020"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try


        Return Answer

    End Function 'GetNbRows

#End Region

#Region "Gestion Table"
    ''' <summary>
    ''' Ajout create vue/table (Vue non implémentées)
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <param name="Table_Type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function AddTable(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String, ByVal Table_Type As String) As QueryAnswer
        ' Runs one CREATE statement chosen by Table_Type. If Table_Type matches none of the four
        ' labels, Request stays empty and that empty text is still sent to the server.
        Dim Answer As New QueryAnswer

        Try


            Using Cxmysql As New MySqlConnection(CX.ConnectionString)
                Dim Request As String
                Dim msqlData As New MySqlDataAdapter
                Request = String.Empty
                'V4.0.1.0 / Ajout Req error if table exists CF cs
                If Table_Type = "Table" Then
                    ' Creates a table with a single auto-increment key named after it. For
                    ' "orders" the key is `IDX_orders` INT(11). "Table Temp" builds exactly the
                    ' same statement, without the TEMPORARY keyword.
                    Request = Request & "CREATE TABLE `" & Table_Name & "` ( `IDX_" & Table_Name & "` INT(11) NOT NULL AUTO_INCREMENT, PRIMARY KEY (`IDX_" & Table_Name & "`)) ENGINE=InnoDB;"
                ElseIf Table_Type = "Table Temp" Then
                    Request = Request & "CREATE TABLE `" & Table_Name & "` ( `IDX_" & Table_Name & "` INT(11) NOT NULL AUTO_INCREMENT, PRIMARY KEY (`IDX_" & Table_Name & "`)) ENGINE=InnoDB;"
                ElseIf Table_Type = "Vue" Then
                    Request = Request & "CREATE TABLE `" & Table_Name & "` AS SELECT * FROM tablename"
                ElseIf Table_Type = "Vue Materialisée" Then
                    ' Same key column as a plain table, with rows spread over four hash partitions
                    ' by that key.
                    Request = Request & "CREATE TABLE `" & Table_Name & "` ( `IDX_" & Table_Name & "` INT(11) NOT NULL AUTO_INCREMENT, PRIMARY KEY (`IDX_" & Table_Name & "`)) PARTITION BY HASH(`IDX_" & Table_Name & "`) PARTITIONS 4;"
                End If

                Using sqlAdapter As New MySqlDataAdapter(DataHelpers.CollapseWhitespace(Request), Cxmysql)
                    Using sqlComm As New MySqlCommand(DataHelpers.CollapseWhitespace(Request))
                        sqlComm.Connection = Cxmysql
                        ' The connection is opened only for this one statement. CREATE TABLE fails
                        ' when the table already exists, and that failure is reported as code
                        ' 1026.
                        Cxmysql.Open()
                        sqlComm.ExecuteNonQuery()
                        Cxmysql.Close()
                    End Using
                End Using
                ' On success JsonContent is an empty string. The catch block sets "{}" instead.
                Answer.JsonContent = String.Empty
                Return Answer
            End Using

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1026"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function 'AddTable
    ''' <summary>
    ''' Creation Table Géré via Collection eValidator (Designer)
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="NewTableName"></param>
    ''' <param name="Fields"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function CreateFullTable(ByVal CX As CX_MySQL_Info, ByVal NewTableName As String, ByVal Fields As String) As QueryAnswer
        ' Builds and runs a CREATE TABLE from a packed field list. Records are separated by "@",
        ' and each record is split on ";". Index 0 is the name, 1 the type, 2 the size, 3 a
        ' not-null flag and 5 a primary-key flag. Index 4 is not read, but a record with fewer
        ' than six parts throws and returns code 1036.
        Dim Answer As New QueryAnswer

        Try
            Dim Request As String = String.Empty
            Request = Request & "CREATE TABLE `" + NewTableName + "` ("
            'Champs du SCript
            Dim AFields() As String = Fields.Split(New Char() {"@"c})
            Dim Field() As String
            Dim FieldPrimay As String = String.Empty
            Dim FieldForm As String = String.Empty
            Dim i As Integer
            For i = 0 To AFields.Count - 1
                ' Empty records, such as the one left by a trailing "@", are skipped.
                If AFields(i) = String.Empty Then Continue For
                Field = AFields(i).Split(";")
                Dim ColName As String = DataHelpers.PrefixIfReserved(Field(0))
                ' Only one key column is kept. If several records carry "1", the last one wins.
                If Field(5) = "1" Then FieldPrimay = ColName
                ' Example: "id;INT;11;1;;1" produces "`id` INT(11) NOT NULL," when
                ' PrefixIfReserved leaves "id" unchanged.
                Request = Request & "`" & ColName & "` " & Field(1)
                If Field(2) <> String.Empty Then
                    ' Val reads the leading number, so "11" gives 11 and text with no leading
                    ' digits gives 0. An empty size field leaves the type without parentheses.
                    Request = Request & "(" & Val(Field(2)).ToString & ")"
                End If
                Request = Request & " "
                ' Only the text "1" marks a column NOT NULL; any other value gives NULL.
                If Field(3).ToLower = "1" Then
                    Request = Request & "NOT NULL"
                Else
                    Request = Request & "NULL"
                End If
                Request = Request & ","
            Next
            ' Each column ends with ",". With a key, that comma separates the last column from the
            ' PRIMARY KEY clause. Without a key, Substring drops the final comma.
            If FieldPrimay <> String.Empty Then
                Request = Request & "  PRIMARY KEY (`" & FieldPrimay & "`)" & vbLf & ") ENGINE=InnoDB;"
            Else
                Request = Request.Substring(0, Request.Length - 1) & vbLf & ") ENGINE=InnoDB;"
            End If

            Request = Request & FieldForm
            'V4.0.1.0 / Ajout Req error if table exists CF cs
            Request = DataHelpers.CollapseWhitespace(Request)
            Dim mydatatable As New DataTable
            ' The statement runs on a connection opened just for it. An existing table with the
            ' same name makes it fail, reported as code 1036.
            Using Cxmysql As New MySqlConnection
                Cxmysql.ConnectionString = CX.ConnectionString 'Connexion Cx
                Using sqlAdapter As New MySqlDataAdapter(Request, Cxmysql)
                    Using sqlComm As New MySqlCommand(Request)
                        sqlComm.Connection = Cxmysql
                        Cxmysql.Open()
                        sqlComm.ExecuteNonQuery()
                        Cxmysql.Close()
                    End Using
                End Using
            End Using
            Answer.JsonContent = String.Empty

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1036"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
            Return Answer
        End Try


        Return Answer

    End Function 'CreateFullTable

    ''' <summary>
    ''' Suppression Table
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' http://www.codeproject.com/KB/questions/218705/how-to-check-if-table-view-and-column-exists-mysql.aspx
    ''' http://www.codeproject.com/KB/questions/218705/how-to-check-if-table-view-and-column-exists-mysql.aspx
    ''' </remarks>

    Public Function DelTable(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String) As QueryAnswer
        ' Drops one table. The name is placed into the statement unquoted, so any needed backticks
        ' or schema prefix must already be part of Table_Name.
        Dim Answer As New QueryAnswer

        Try
            Dim Request As String

            ' There is no IF EXISTS, so dropping a missing table fails and returns code 1024.
            Request = "DROP TABLE " & Table_Name
            Request = DataHelpers.CollapseWhitespace(Request)
            Using Cxmysql As New MySqlConnection
                Cxmysql.ConnectionString = CX.ConnectionString 'Connexion Cx
                Using sqlAdapter As New MySqlDataAdapter(Request, Cxmysql)
                    Using sqlComm As New MySqlCommand(Request)
                        sqlComm.Connection = Cxmysql
                        Cxmysql.Open()
                        sqlComm.ExecuteNonQuery()
                        Cxmysql.Close()
                    End Using
                End Using
            End Using

            ' Success gives an empty JsonContent and no error code.
            Answer.JsonContent = String.Empty


        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1024"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
            Return Answer
        End Try


        Return Answer

    End Function 'DelTable

#End Region
#Region "Gestion Colonnes"

    ''' <summary>
    ''' ALTER TABLE `tmp` CHANGE `data_send` `data_send` VARCHAR(100) CHARACTER SET utf8 COLLATE utf8_general_ci NOT NULL; 
    ''' ALTER TABLE `infra_serveurs` CHANGE `in_version_os` `in_version_os` VARCHAR(255) CHARACTER SET utf8 COLLATE utf8_general_ci NOT NULL;
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Table_Name"></param>
    ''' <param name="Columns"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function UpdateColumns(ByVal CX As CX_MySQL_Info, ByVal Table_Name As String, ByVal Columns As String) As QueryAnswer
        ' Applies a list of column changes to one table as a single batch of ALTER TABLE
        ' statements. Columns is a JSON array of eCOLUMN. Each entry's ColumnAction is "Add",
        ' "Del" or "Mod"; entries with any other action add nothing to the batch.
        Dim Answer As New QueryAnswer
        Dim myColumn As eCOLUMN
        ''V4.0.1.0 / Ajout Req Column Order 
        Dim arColumns() As eCOLUMN = JsonConvert.DeserializeObject(Of eCOLUMN())(Columns)
        Dim Request As String = String.Empty
        Dim myIncr As Integer

        Try
            Dim dc As New DataColumn()
            For myIncr = 0 To arColumns.Length - 1

                myColumn = arColumns(myIncr)
                If myColumn.ColumnAction = "Add" Then
                    ' Example: an "Add" entry for price, type "numeric", nullable "YES", default
                    ' "0" gives "ALTER TABLE `t` ADD `price` DOUBLE PRECISION NULL DEFAULT '0';".
                    Request = Request & "ALTER TABLE `" & Table_Name & "` ADD `" & myColumn.ColumnName & "` "
                    Request = Request + ConversionMysqlType_Add(myColumn.ColumnType, myColumn.ColumnSize)

                    ' Only "NO", in any case, makes the column NOT NULL. Every other value,
                    ' including an empty one, gives NULL.
                    If myColumn.ColumnNullable.ToUpper() = "NO" Then
                        Request = Request & " NOT NULL"
                    Else
                        Request = Request & " NULL"
                    End If

                    ' The default is always written as a quoted literal, so numeric defaults reach
                    ' the server as text.
                    If myColumn.ColumnDefault <> String.Empty Then
                        Request = Request & " DEFAULT '" & myColumn.ColumnDefault & "'"
                    End If
                    Request = Request & ";"

                ElseIf myColumn.ColumnAction = "Del" Then
                    ' Drops the column by name. No type or default information is used.
                    Request = Request & "ALTER TABLE `" & Table_Name & "` DROP `" & myColumn.ColumnName & "`;"

                ElseIf myColumn.ColumnAction = "Mod" Then
                    'CHANGE `in_ip` `in_ip` VARCHAR( 255 ) CHARACTER SET utf8 COLLATE utf8_general_ci NOT NULL 
                    Request = Request & "ALTER TABLE `" & Table_Name & "` CHANGE `" & myColumn.ColumnName & "` `" & myColumn.ColumnName & "`"
                    ' CHANGE repeats the same name as both old and new name. The column keeps its
                    ' name and only its definition is replaced.
                    Request = Request + ConversionMysqlType_Add(myColumn.ColumnType, myColumn.ColumnSize)
                    If myColumn.ColumnNullable.ToUpper() = "NO" Then
                        Request = Request & " NOT NULL"
                    Else
                        Request = Request & " NULL"
                    End If

                    If myColumn.ColumnDefault <> String.Empty Then
                        Request = Request & " DEFAULT '" & myColumn.ColumnDefault & "'"
                    End If
                    Request = Request & ";"
                End If
            Next
            ' All statements are joined into one text separated by ";" and sent to the server in a
            ' single call.
            Request = DataHelpers.CollapseWhitespace(Request)

            Dim mycx As New MySqlConnection
            mycx.ConnectionString = CX.ConnectionString
            Dim cmd As New MySqlCommand
            cmd.Connection = mycx
            cmd.CommandType = CommandType.Text

            Try
                ' MySQL commits each ALTER TABLE on its own. If a later statement in the batch
                ' fails, the earlier ones stay applied, and code 1034 is returned.
                cmd.Connection.Open()
                cmd.CommandText = Request
                cmd.ExecuteNonQuery()
                cmd.Connection.Close()
            Catch ex As Exception
                cmd.Connection.Close()
                Answer.JsonContent = "{}"
                Answer.ErrorCode = "1034"
                Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
                Return Answer
            End Try
            Answer.JsonContent = String.Empty

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1035"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function 'UpdateColumns

    ''' <summary>
    ''' Maps the PostgreSQL-style type names used by callers onto MySQL column types. Sized types
    ''' append ColumnSize as given, so ("varchar", 80) gives "varchar(80)" and ("decimal", "10,2")
    ''' gives "DECIMAL(10,2)". A name with no matching case, such as "MEDIUMTEXT", is returned
    ''' unchanged.
    ''' </summary>
    Private Function ConversionMysqlType_Add(ByVal ColumnType As Object, ByVal ColumnSize As Object) As Object
        'Conversion eDORM (PostgreSQL Type) VS MySQL
        'TinyInt non Géré Pgsql

        Select Case ColumnType
            Case "boolean"
                Return "BIT"
            Case "int2"
                Return "SMALLINT"
            Case "int4"
                Return "INT"
            Case "int8"
                Return "BIGINT"
            Case "int16"
                ' There is no 16-byte integer type here, so these values are kept as 16-character
                ' text.
                Return "VARCHAR( 16 )" 'Aucun type BigInt16 en MySQL
            Case "text"
                Return "TEXT"
            Case "timestamp"
                Return "TIMESTAMP"
            Case "date"
                Return "DATE"
            Case "time"
                Return "TIME"
            Case "float"
                ' float and numeric both become DOUBLE PRECISION, and ColumnSize is ignored for
                ' them.
                Return "DOUBLE PRECISION"
            Case "numeric"
                Return "DOUBLE PRECISION"
            Case "json"
                Return "JSON"
            Case "bytea"
                Return "LONGBLOB"
            Case "uuid"
                Return "CHAR(36)"
            Case "character varying"
                ' ColumnSize must not be Nothing for the sized cases, because ToString is called
                ' on it directly.
                Return "VARCHAR(" & ColumnSize.ToString() & ")"
            Case "varchar"
                Return ColumnType + "(" + ColumnSize.ToString() + ")"
            Case "character"
                Return "CHAR(" & ColumnSize.ToString() & ")"
            Case "decimal"
                Return "DECIMAL(" & ColumnSize.ToString() & ")"
            Case "bit"
                Return "BIT(" & ColumnSize.ToString() & ")"
            ' This uppercase spelling has its own case and yields NVARCHAR, while the lowercase
            ' "character varying" yields VARCHAR.
            Case "CHARACTER VARYING"
                Return "NVARCHAR(" & ColumnSize.ToString() & ")"
        End Select
        Return ColumnType


    End Function 'ConversionMysqlType_Add
#End Region
#Region "Test et Execution Script"


    ''' <summary>
    ''' Check and Execute Script
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Script"></param>
    ''' <param name="Exec"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExecSqlScript(ByVal CX As CX_MySQL_Info, ByVal Script As String, ByVal Exec As Boolean) As QueryAnswer
        ' Splits a script into statements and either runs them or, when Exec is False, sends each
        ' one prefixed with EXPLAIN. In that mode the server analyses each statement instead of
        ' running it.
        Dim Answer As New QueryAnswer
        Dim i As Integer

        'V4.0.1.0 / Ajout commande check Script
        Try
            ' Lines are split on LF. A line is skipped when it starts with "--" at its very first
            ' character or is blank. An indented comment is kept as SQL.
            Dim ScriptLines() As String = Script.Split(vbLf)
            Dim ScriptComp As String = String.Empty
            Dim CurLine As String
            For i = 0 To ScriptLines.Length - 1
                CurLine = ScriptLines.GetValue(i)
                If CurLine.IndexOf("--") = 0 Then 'Commentaire
                    Continue For
                End If
                If Trim(CurLine) = String.Empty Then 'Ligne vide
                    Continue For
                End If
                ' A line holding only GO becomes a statement separator. Every other line is joined
                ' to the previous one with a space.
                If Trim(CurLine).ToUpper() = "GO" Then 'basic cmd mode Enter
                    ScriptComp = ScriptComp & ";"
                Else
                    ScriptComp = ScriptComp & CurLine & " "
                End If
            Next

            ScriptComp = DataHelpers.CollapseWhitespace(ScriptComp)
            ' Statements are then cut at every ";", including one inside quoted text. Example:
            ' "SELECT 1", "GO", "SELECT 2;" join into "SELECT 1 ;SELECT 2; " before
            ' CollapseWhitespace, then split into "SELECT 1 ", "SELECT 2" and a trailing piece.
            Dim AScripts() As String = ScriptComp.Split(";")
            Dim sCommand As MySqlCommand
            Dim MysqlCX As New MySqlConnection

            MysqlCX.ConnectionString = CX.ConnectionString
            sCommand = New MySqlCommand
            sCommand.Connection = MysqlCX
            sCommand.CommandType = CommandType.Text

            Try
                ' One connection stays open for the whole loop, so statements run in script order
                ' on the same session.
                sCommand.Connection.Open()
                For i = 0 To AScripts.Length - 1
                    If Exec = False Then
                        sCommand.CommandText = "EXPLAIN " + AScripts.GetValue(i)
                    Else
                        sCommand.CommandText = AScripts.GetValue(i)
                    End If
                    ' Pieces that are empty, or that would be a bare "EXPLAIN ", are not sent.
                    If sCommand.CommandText <> String.Empty And sCommand.CommandText <> "EXPLAIN " Then
                        sCommand.ExecuteNonQuery()
                    End If
                Next
                sCommand.Connection.Close()
                Answer.JsonContent = String.Empty
                ' The first failing statement stops the loop and returns code 1027. In Exec mode
                ' the statements before it stay applied.
                Return Answer

            Catch ex As Exception
                Answer.JsonContent = "{}"
                Answer.ErrorCode = "1027"
                Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
            Finally
                ' The command and connection are disposed on both the success and the failure
                ' path. Code 1028 covers errors while splitting the script.
                sCommand.Dispose()
                MysqlCX.Dispose()
            End Try


        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1028"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try
        Return Answer

    End Function 'CheckExecSqlScript

    ''' <summary>
    ''' Exec Sql Request
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Request"></param>
    ''' <param name="RequestType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ExecSqlRequest(ByVal CX As CX_MySQL_Info, ByVal Request As String, ByVal RequestType As String, ByVal nolimit As Boolean) As QueryAnswer
        'request  SELECT || ........
        Dim Answer As New QueryAnswer
        ' Runs one caller-supplied statement. RequestType "Select" or "MySQL" returns the rows as
        ' JSON. "Update", "Delete" or "Insert" returns the affected row count. Any other
        ' RequestType executes nothing and returns an answer with no error code.
        Dim myAdapter As MySqlDataAdapter

        'V4.0.1.0 / Ajout commande check Script
        Try

            myAdapter = New MySqlDataAdapter
            Dim Req As String
            Req = DataHelpers.CollapseWhitespace(Request)
            ' Ajout Timeout
            CX.ConnectionString += "Connection Timeout=600;"

            If RequestType = "Select" Or RequestType = "MySQL" Then

                Using mcx As New MySqlConnection(CX.ConnectionString + "Connection Timeout=600;")
                    Dim mcmd As MySqlCommand = mcx.CreateCommand()
                    Dim mydatatable As New DataTable
                    myAdapter = New MySqlDataAdapter
                    mcmd.CommandText = Req
                    mcx.Open()
                    myAdapter.SelectCommand = mcmd
                    myAdapter.Fill(mydatatable)
                    ' nolimit selects the full serialiser, TableToJson, instead of
                    ' TableToJsonLimited.
                    If nolimit = True Then

                        Answer.JsonContent = DataHelpers.TableToJson(mydatatable)
                    Else
                        Answer.JsonContent = DataHelpers.TableToJsonLimited(mydatatable)
                    End If

                    mydatatable.Dispose()
                    myAdapter.Dispose()
                End Using

            ElseIf RequestType = "Update" Or RequestType = "Delete" Or RequestType = "Insert" Then
                Using mcx As New MySqlConnection(CX.ConnectionString)
                    Using mcmd As MySqlCommand = New MySqlCommand(Req)
                        Dim nbRows As Integer
                        mcmd.Connection = mcx
                        mcx.Open()
                        nbRows = mcmd.ExecuteNonQuery()
                        mcx.Close()
                        ' Three affected rows give "[{nbRows: 3}]". The key is written without
                        ' quotes, so readers must accept that form.
                        Answer.JsonContent = "[{nbRows: " + nbRows.ToString + "}]"
                    End Using

                End Using

            End If

        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1029"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try


        Return Answer

    End Function 'ExecSqlRequest

#End Region
#Region "Export"
    ''' <summary>
    ''' Exports a table in two steps. When from and size are both empty, it returns only the row
    ''' count, with InfoMessage "Export big file not allowed". When both are given, it returns one
    ''' page of rows as full JSON. Example: from "2000", size "1000" returns up to 1000 rows after
    ''' skipping 2000.
    ''' </summary>
    Public Function getFullCSV(ByVal CX As CX_MySQL_Info, ByVal Table As String, ByVal RequestType As String, from As String, size As String) As QueryAnswer
        Dim request As String = String.Empty
        Dim myAdapter As New MySqlDataAdapter
        Dim Answer As New QueryAnswer

        Try
            Dim mydatatable As DataTable
            ' A longer 1800-second timeout is used here. It is added to a local copy, so the
            ' caller's string is unchanged.
            Using mcx As New MySqlConnection(CX.ConnectionString + "Connection Timeout=1800;")
                mydatatable = New DataTable
                myAdapter = New MySqlDataAdapter
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                ' If only one of from and size is empty, this step is skipped, and the paged query
                ' below is built with an empty value in it.
                If from = String.Empty And size = String.Empty Then
                    ' The count query uses the table name unquoted, while the page query wraps it
                    ' in backticks.
                    request = "SELECT count(*) as nblines FROM " & Table
                    request = DataHelpers.CollapseWhitespace(request)
                    mcmd.CommandText = request

                    mcx.Open()
                    myAdapter.SelectCommand = mcmd
                    myAdapter.Fill(mydatatable)
                    ' COUNT(*) always yields one row, so count mode always returns here, with the
                    ' number as plain text in JsonContent.
                    If mydatatable.Rows.Count > 0 Then
                        Answer.InfoMessage = "Export big file not allowed"
                        Answer.JsonContent = mydatatable.Rows(0).Item("nblines").ToString()
                        mydatatable.Dispose()
                        myAdapter.Dispose()
                        Return Answer
                    End If
                End If

                ' With no ORDER BY, the order of rows in each page is whatever order the server
                ' returns them in.
                request = "SELECT * FROM `" & Table & "` limit " & size.ToString + " offset " & from.ToString
                request = DataHelpers.CollapseWhitespace(request)
                mcmd.CommandText = request
                mcx.Open()
                myAdapter.SelectCommand = mcmd
                myAdapter.Fill(mydatatable)
                Answer.InfoMessage = String.Empty
                Answer.JsonContent = DataHelpers.TableToJson(mydatatable)
                mydatatable.Dispose()
                myAdapter.Dispose()
                Return Answer
            End Using

        Catch ex As Exception
            Answer.ErrorCode = "1053"
            ' Unlike the other methods, the message includes ex.ToString(), passed through
            ' SanitizeText. It has no "Error:<code>>" prefix.
            Answer.ErrorMessage = DataHelpers.SanitizeText(ex.Message + vbCrLf + ex.ToString())
            Return Answer
        Finally
            ' The adapter is disposed again on every exit path. A second Dispose of an already
            ' disposed adapter does nothing further.
            myAdapter.Dispose()
        End Try

    End Function 'getFullCSV

#End Region
#Region "Insert Datas"

    ''' <summary>
    ''' Bulk-loads a delimited file into TableName with MySqlBulkLoader. Match lists
    ''' "dbColumn;fileColumn" pairs separated by "@". On success the answer carries no error code
    ''' and no content.
    ''' </summary>
    Public Function InsertData(ByVal CX As CX_MySQL_Info, ByVal TableName As String, ByVal Match As String, ByVal Separator As String,
                               ByVal Header As Boolean, ByVal Guid_Company As String, ByVal Path As String) As QueryAnswer

        Dim Answer As New QueryAnswer
        Dim j As Integer
        Try

            Using cn As New MySqlConnection(CX.ConnectionString)
                Dim loader As New MySqlBulkLoader(cn)
                loader.TableName = TableName
                ' The two characters backslash and t, as received from callers, are turned into a
                ' real tab.
                If Separator = "\t" Then
                    Separator = vbTab
                End If
                loader.FieldTerminator = Separator
                Dim FileContent As String = File.ReadAllText(Path)
                ' The whole file is read just to pick the line ending. CRLF is used if present,
                ' otherwise LF, and CR only when neither appears.
                loader.LineTerminator = If(FileContent.Contains(vbCrLf), vbCrLf, If(FileContent.Contains(vbLf), vbLf, vbCr))

                loader.FileName = Path
                ' Header skips exactly one leading line.
                If Header = True Then loader.NumberOfLinesToSkip = 1

                loader.Columns.Clear()
                Dim ListMatchs() As String = Match.Split(New Char() {"@"c})
                ' The array holds 501 names, indexes 0 to 500. More pairs than that throw, and the
                ' call returns code 1014.
                Dim ListcolumnName(500) As String
                Dim j1 As Integer = 0
                Dim ListMatch() As String
                For Each f As String In ListMatchs
                    Dim cMatching As New MATCHING
                    If f <> String.Empty Then
                        ListMatch = f.Split(";")
                        cMatching.COLDATA = DataHelpers.PrefixIfReserved(ListMatch(0))
                        ' COLFILE is stored but never used. The loader gets only database column
                        ' names, in the listed order, so file fields are matched to them by
                        ' position.
                        cMatching.COLFILE = ListMatch(1)
                        ListcolumnName(j1) = cMatching.COLDATA
                        j1 = j1 + 1
                    End If
                Next

                For j = 0 To 500
                    ' In VB a Nothing string equals String.Empty, so unused slots are skipped.
                    If ListcolumnName(j) <> String.Empty Then
                        loader.Columns.Add(ListcolumnName(j))
                    End If
                Next

                ' Load runs the server-side bulk load. The row count it returns is not kept.
                loader.Load()
            End Using

        Catch e As Exception
            Answer.ErrorCode = "1014"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & e.Message
        End Try

        Return Answer

    End Function 'InsertData

#End Region

#Region "Exec Sql / Select"

    ''' <summary>
    ''' Exec Query Select
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function Select_Query(ByVal CX As CX_MySQL_Info, ByVal Request As String) As QueryAnswer
        ' Runs a single SELECT text and returns the rows through TableToJsonLimited. Failures give
        ' "{}" and code 1025.
        Dim Answer As New QueryAnswer
        Dim myAdapter As MySqlDataAdapter

        Try
            ' This appends to the caller's CX object as well, so repeated calls keep lengthening
            ' its ConnectionString.
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                Dim mdt As DataTable
                myAdapter = New MySqlDataAdapter
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                mdt = New DataTable
                myAdapter = New MySqlDataAdapter
                mcmd.CommandText = DataHelpers.CollapseWhitespace(Request)
                mcx.Open()
                myAdapter.SelectCommand = mcmd
                myAdapter.Fill(mdt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(mdt)
                mdt.Dispose()
                myAdapter.Dispose()
            End Using
        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1025"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' Update Query
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function Update_Query(ByVal CX As CX_MySQL_Info, ByVal Request As String) As QueryAnswer
        ' Runs one non-query statement. JsonContent is "[]" both on success and on failure, so
        ' only ErrorCode 1032 tells the two apart.
        Dim Answer As New QueryAnswer

        Try
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                Dim myAdapter As MySqlDataAdapter = New MySqlDataAdapter
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                mcmd.CommandText = DataHelpers.CollapseWhitespace(Request)
                mcx.Open()
                mcmd.ExecuteNonQuery()
                mcx.Close()
                Answer.JsonContent = "[]" 'Serialised mydatatable
                myAdapter.Dispose()
            End Using
        Catch ex As Exception
            Answer.JsonContent = "[]" 'Serialised mydatatable
            Answer.ErrorCode = "1032"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' Insert Query
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="Request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function Insert_Query(ByVal CX As CX_MySQL_Info, ByVal Request As String) As QueryAnswer
        ' Same flow as Update_Query, but a failure is reported as code 1022. The affected-row
        ' count is not returned.
        Dim Answer As New QueryAnswer
        Dim cmd As MySqlCommand
        Dim datareader As MySqlDataAdapter

        Try
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                datareader = New MySqlDataAdapter
                cmd = mcx.CreateCommand()
                cmd.CommandText = DataHelpers.CollapseWhitespace(Request)
                mcx.Open()
                cmd.ExecuteNonQuery()
                mcx.Close()
                Answer.JsonContent = "[]" 'Serialised mydatatable
                datareader.Dispose()
            End Using
        Catch ex As Exception
            Answer.JsonContent = "[]" 'Serialised mydatatable
            Answer.ErrorCode = "1022"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function


    ''' <summary>
    ''' SearchQuery
    ''' NB : Fonction retourne 1000 lignes max
    ''' </summary>
    ''' <param name="CX">connection to catalog</param>
    ''' <param name="Table">table perform search</param>
    ''' <param name="Search">array json ex: '[{search:'Surv', colum:'cs_publics'} , {search: 'P1'} ]'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function Search_Query(ByVal CX As CX_MySQL_Info, ByVal Table As String, ByVal Search As String) As QueryAnswer
        ' Searches one table using a JSON array of objects whose properties are "Search" and
        ' "Column", matched with exact case. Every listed column is selected, and a row matches if
        ' any single condition holds. The query is capped at 1000 rows.
        Dim Answer As New QueryAnswer
        Dim myAdapter As MySqlDataAdapter
        Dim srch As String = String.Empty
        Dim col As String = String.Empty
        Dim srchParams As New List(Of MySqlParameter)

        Try
            Dim ns1 As JArray = JArray.Parse(Search)
            Dim listElm As List(Of JToken) = ns1.Children().ToList()
            ' Example: [{"Search":"Surv","Column":"cs_publics"},{"Column":"id"}] gives col
            ' "`cs_publics`,`id`," and srch "(`cs_publics` LIKE @srch0) OR(`id` IS NOT NULL) OR",
            ' with @srch0 bound to "%Surv%".
            If listElm.Count > 0 Then
                For Each elem As JToken In listElm
                    Dim s As String = String.Empty
                    Dim c As String = String.Empty
                    For Each item As JProperty In elem
                        item.CreateReader()
                        If item.Name.ToString() = "Search" Then
                            s = CStr(item.Value)
                        ElseIf item.Name.ToString() = "Column" Then
                            c = CStr(item.Value)
                        End If
                    Next
                    ' An element with no Column property quotes an empty name, which gives "``".
                    Dim qs As String = QuoteIdentifier(c)
                    col = col & qs & ","
                    ' An empty search text matches every row whose column value is not null.
                    If s = String.Empty Then
                        srch = srch & "(" & qs & " IS NOT NULL) OR"
                    Else
                        ' Parameter names are numbered from the list's current size, so each one
                        ' is unique within the query.
                        Dim pName As String = "@srch" & srchParams.Count.ToString()
                        srch = srch & "(" & qs & " LIKE " & pName & ") OR"
                        srchParams.Add(New MySqlParameter(pName, "%" & s & "%"))
                    End If
                Next
            End If
        Catch e As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1033"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & e.Message
            Return Answer
        End Try

        Try
            ' The trailing "OR" and "," left by the loop are removed before the text is inserted
            ' into the query. An empty array leaves both parts empty.
            srch = DataHelpers.RemoveSuffix(srch, "OR")
            col = DataHelpers.RemoveSuffix(col, ",")
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                Dim mdt As DataTable
                myAdapter = New MySqlDataAdapter
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                mdt = New DataTable
                myAdapter = New MySqlDataAdapter
                ' The search text reaches the server only through the bound parameters. Column and
                ' table names are embedded as backtick-quoted text.
                Dim Request As String = "Select " & col & " FROM `" & Table & "` WHERE (" & srch & ") LIMIT 1000"
                mcmd.CommandText = DataHelpers.CollapseWhitespace(Request)
                For Each p As MySqlParameter In srchParams
                    mcmd.Parameters.Add(p)
                Next
                mcx.Open()
                myAdapter.SelectCommand = mcmd
                myAdapter.Fill(mdt)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(mdt)
                mdt.Dispose()
                myAdapter.Dispose()
            End Using
        Catch ex As Exception
            Answer.JsonContent = "{}"
            Answer.ErrorCode = "1033"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' Wraps a name in backticks and doubles any backtick inside it, so my`col becomes `my``col`.
    ''' Nothing becomes an empty quoted name.
    ''' </summary>
    Private Shared Function QuoteIdentifier(ByVal name As String) As String
        Return "`" & If(name, String.Empty).Replace("`", "``") & "`"
    End Function

#End Region

#Region "Select Update Insert"

    ''' <summary>
    ''' Fills the $$ placeholders first and then runs QUERY_DESCRI.Request as a SELECT. PK_value is
    ''' only checked for being non-empty and is never inserted into the query here.
    ''' </summary>
    Public Function Select_A_Record(ByVal CX As CX_MySQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        Dim Answer As New QueryAnswer

        QUERY_DESCRI = SearchAndReplace(QUERY_DESCRI)
        Try

            ' A missing key value returns code 1052 without touching the database.
            If QUERY_DESCRI.PK_value = String.Empty Then
                Answer.ErrorMessage = "Error - Primary Key value not defined"
                Answer.ErrorCode = "1052"
            Else
                CX.ConnectionString += "Connection Timeout=600;"
                Using mcx As New MySqlConnection(CX.ConnectionString)
                    Dim myAdapter As New MySqlDataAdapter
                    Dim mcmd As MySqlCommand = mcx.CreateCommand()
                    Dim mdt As New DataTable
                    mcmd.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)
                    mcx.Open()
                    myAdapter.SelectCommand = mcmd
                    myAdapter.Fill(mdt)
                    Answer.JsonContent = DataHelpers.TableToJsonLimited(mdt)
                    mdt.Dispose()
                    myAdapter.Dispose()
                End Using
            End If

        Catch ex As Exception
            Answer.JsonContent = String.Empty
            Answer.ErrorCode = "1047"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function


    ''' <summary>
    ''' Update_A_Record
    ''' </summary>
    ''' <param name="QUERY_DESCRI"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update_A_Record(ByVal CX As CX_MySQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        ' Saves one record. An empty PK_value means insert, and the answer returns the new id.
        ' Otherwise the update is tried first and falls back to InsertRequest when no row is
        ' affected.
        Dim Answer As New QueryAnswer
        Dim myConnection As New MySqlConnection
        myConnection.ConnectionString = CX.ConnectionString
        Dim myRows As Integer = 0
        QUERY_DESCRI = SearchAndReplace(QUERY_DESCRI)

        If QUERY_DESCRI.PK_value = String.Empty Then
            ' This message is kept on the insert path, and " INSERT OK" is appended to it on
            ' success. Callers therefore see both texts in ErrorMessage.
            Answer.ErrorMessage = "Error - Primary Key value not defined"
            Try
                Using sqlCommand As New MySqlCommand(DataHelpers.CollapseWhitespace(QUERY_DESCRI.InsertRequest))
                    sqlCommand.Connection = myConnection
                    myConnection.Open()
                    myRows = sqlCommand.ExecuteNonQuery
                    If myRows > 0 Then
                        'Recup l'uid de la nouvelle ligne insérer
                        sqlCommand.CommandText = "SELECT LAST_INSERT_ID()"
                        ' The id is converted to its decimal text and returned in JsonContent with
                        ' an empty ErrorCode.
                        Dim AnsUid As String = sqlCommand.ExecuteScalar

                        Answer.JsonContent = AnsUid
                        Answer.ErrorCode = String.Empty
                        Answer.ErrorMessage += " INSERT OK"

                    End If
                    myConnection.Close()
                End Using
            Catch myException As Exception
                Answer.JsonContent = String.Empty
                ' This path uses the text "Insert error" as its code instead of a number.
                Answer.ErrorCode = "Insert error"
                Answer.ErrorMessage += "  Other insert error :" & myException.Message
            Finally
                myConnection.Dispose()
            End Try
        Else
            'UPDATE
            Try
                ' "[UID]" in the update text is replaced by the bare word uid before running.
                Using sqlCommand As New MySqlCommand(
                 Replace(DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request), "[UID]", "uid")
                 )
                    sqlCommand.Connection = myConnection
                    myConnection.Open()
                    myRows = sqlCommand.ExecuteNonQuery
                    myConnection.Close()
                End Using

                ' Zero or -1 affected rows means the update matched nothing, so the insert text is
                ' tried next.
                If myRows = 0 Or myRows = -1 Then
                    'Tentative insertion MD5 / Utilisation possible car PK_value non remplie
                    'Message 1064 / Appeler l'insertion
                    Try
                        ' Code 1052 stays set even when the fallback insert succeeds. Success
                        ' shows only as the " INSERT OK" suffix on ErrorMessage.
                        Answer.ErrorCode = "1052"
                        Answer.ErrorMessage = "Error:" & " Starting INSERT : " & DataHelpers.CollapseWhitespace(QUERY_DESCRI.InsertRequest)
                        Using sqlInsert As New MySqlCommand(DataHelpers.CollapseWhitespace(QUERY_DESCRI.InsertRequest))
                            sqlInsert.Connection = myConnection
                            myConnection.Open()
                            myRows = sqlInsert.ExecuteNonQuery
                            myConnection.Close()
                        End Using
                        If myRows > 0 Then
                            Answer.ErrorMessage += " INSERT OK"
                        End If

                    Catch ex As Exception
                        ' A failed fallback insert appends its message here and does not reach the
                        ' outer handler.
                        Answer.ErrorMessage += " Other insert error :" & ex.Message
                    End Try

                End If

            Catch ex As Exception
                Answer.JsonContent = String.Empty
                Answer.ErrorCode = "1047"
                Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
            Finally
                ' The connection is disposed whichever branch ran. Each branch closes it after its
                ' own statements.
                myConnection.Dispose()
            End Try
        End If

        Return Answer

    End Function


#End Region

#Region "Gestion Dodataform"

    ''' <summary>
    ''' Gestion Grid
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="QUERY_DESCRI"></param>
    ''' <returns></returns>
    ''' <remarks>Normalement utilisé par Select_A_Record</remarks>
    Public Function Select_List_Records(ByVal CX As CX_MySQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        ' Fills the placeholders and runs QUERY_DESCRI.Request as a SELECT for list display.
        ' Failures give an empty JsonContent and code 1023.
        Dim Answer As New QueryAnswer
        QUERY_DESCRI = SearchAndReplace(QUERY_DESCRI)
        Try
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                Dim mydatatable As New DataTable
                Dim myAdapter As New MySqlDataAdapter
                mcmd.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)

                mcx.Open()
                myAdapter.SelectCommand = mcmd
                myAdapter.Fill(mydatatable)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(mydatatable)
                mydatatable.Dispose()
                myAdapter.Dispose()
            End Using

        Catch ex As Exception
            Answer.JsonContent = String.Empty
            Answer.ErrorCode = "1023"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function
    ''' <summary>
    ''' Gestion Grid
    ''' </summary>
    ''' <param name="CX"></param>
    ''' <param name="QUERY_DESCRI"></param>
    ''' <returns></returns>
    ''' <remarks>Normalement utilisé par Select_A_Record</remarks>

    Public Function Select_Datagrid_Records(ByVal CX As CX_MySQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        ' Same steps as Select_List_Records. The only difference is that failures are reported as
        ' code 1041.
        Dim Answer As New QueryAnswer

        QUERY_DESCRI = SearchAndReplace(QUERY_DESCRI)
        Try
            CX.ConnectionString += "Connection Timeout=600;"
            Using mcx As New MySqlConnection(CX.ConnectionString)
                Dim mcmd As MySqlCommand = mcx.CreateCommand()
                Dim mydatatable As New DataTable
                Dim myAdapter As New MySqlDataAdapter
                mcmd.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)

                mcx.Open()
                myAdapter.SelectCommand = mcmd
                myAdapter.Fill(mydatatable)
                Answer.JsonContent = DataHelpers.TableToJsonLimited(mydatatable)
                mydatatable.Dispose()
                myAdapter.Dispose()
            End Using


        Catch ex As Exception
            Answer.JsonContent = String.Empty
            Answer.ErrorCode = "1041"
            Answer.ErrorMessage = "Error:" & Answer.ErrorCode & ">" & ex.Message
        End Try

        Return Answer

    End Function

    ''' <summary>
    ''' Replaces "$$name$$" placeholders with bare names in both Request and InsertRequest. It
    ''' covers every listed DB column, the table and the primary key. Example: with column nom and
    ''' table clients, "SELECT $$nom$$ FROM $$clients$$" becomes "SELECT nom FROM clients".
    ''' Placeholders for any other name are left as they are.
    ''' </summary>
    Private Function SearchAndReplace(ByVal QUERY_DESCRI As CX_REQUEST) As CX_REQUEST
        Dim i As Integer
        Dim ccolname As String
        'V9.4.8.2
        'Request a la volée
        'Ajout double quote système / Functions,tables, etc ....
        For i = 0 To QUERY_DESCRI.DB_Columns.Count - 1
            With QUERY_DESCRI.DB_Columns(i)
                ccolname = .ColumnName
                ' VB Replace compares with exact case by default, so the placeholder must match
                ' the stored name's case.
                QUERY_DESCRI.Request = Replace(QUERY_DESCRI.Request, "$$" & ccolname & "$$", ccolname)
                QUERY_DESCRI.InsertRequest = Replace(QUERY_DESCRI.InsertRequest, "$$" & ccolname & "$$", ccolname)
            End With
        Next
        QUERY_DESCRI.Request = Replace(QUERY_DESCRI.Request, "$$" & QUERY_DESCRI.Table & "$$", QUERY_DESCRI.Table)
        QUERY_DESCRI.InsertRequest = Replace(QUERY_DESCRI.InsertRequest, "$$" & QUERY_DESCRI.Table & "$$", QUERY_DESCRI.Table)
        QUERY_DESCRI.Request = Replace(QUERY_DESCRI.Request, "$$" & QUERY_DESCRI.PK & "$$", QUERY_DESCRI.PK)
        QUERY_DESCRI.InsertRequest = Replace(QUERY_DESCRI.InsertRequest, "$$" & QUERY_DESCRI.PK & "$$", QUERY_DESCRI.PK)
        ' If Request contains "MD5", every "MD5" is removed and "  WHERE $$Uid$$" is appended.
        ' That placeholder is added after the replacements and stays literal in the returned text.
        If InStr(QUERY_DESCRI.Request, "MD5") > 0 Then
            QUERY_DESCRI.Request = Replace(QUERY_DESCRI.Request, "MD5", String.Empty) & "  WHERE $$Uid$$"
        End If
        ' The changed value is returned, and callers assign it back to their own variable.
        Return QUERY_DESCRI

    End Function

#End Region

End Class 'PluginMySQL
