Imports Newtonsoft.Json.Linq
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Wraps SQL Server access for a plugin. InitCX turns a server, catalog, user and password
''' description into a CX_SQL_Info that carries a connection string plus table and view counts;
''' every data method then takes that CX_SQL_Info and opens its own SqlConnection from its
''' ConnectionString. The methods cover schema reads, table and column DDL, script and ad hoc query
''' execution, paged table reads, CSV bulk import and single-record select or upsert. Results come
''' back in a QueryAnswer: JsonContent holds rows or a small marker, and most failures are caught
''' and reported through ErrorCode and an ErrorMessage shaped "Error[code] &gt; message" instead of
''' being thrown. No connection is kept between calls, so only ConnectionString links InitCX to the
''' rest.
''' </summary>
Public Class PluginSQL
    Implements IDisposable

    ''' <summary>
    ''' Raw connection inputs that InitCX joins into a connection string. The parameterless
    ''' constructor sets every field to String.Empty rather than Nothing, so the concatenation in
    ''' InitCX always yields text.
    ''' </summary>
    <Serializable>
    Public Class CX_DESCRIPTION
        Public Server As String
        Public Catalog As String
        Public Cx_User As String
        Public Cx_Pwd As String
        Public Sub New()
            Server = String.Empty
            Catalog = String.Empty
            Cx_User = String.Empty
            Cx_Pwd = String.Empty
        End Sub

        ''' <summary>
        ''' Copies the four values unchanged. InitCX places them in the order Server, Database, User
        ''' Id, Password, and applies no quoting, so each value goes into the connection string
        ''' exactly as given.
        ''' </summary>
        Public Sub New(ByVal Me_Server As String,
                        ByVal Me_Catalog As String,
                        ByVal Me_Cx_User As String,
                        ByVal Me_Cx_Pwd As String)
            Server = Me_Server
            Catalog = Me_Catalog
            Cx_User = Me_Cx_User
            Cx_Pwd = Me_Cx_Pwd
        End Sub

    End Class

    ''' <summary>
    ''' Result of InitCX and the handle passed to every data method. Those methods read only
    ''' ConnectionString; Tables, Views, ErrorCode and ErrorMessage report what InitCX found when it
    ''' tested the connection.
    ''' </summary>
    <Serializable>
    Public Class CX_SQL_Info
        Public Designation As String
        Public ConnectionString As String
        Public Plugin As String
        Public Tables As Integer
        Public Views As Integer
        ''' <summary>
        ''' Stays empty on success. InitCX sets DBnoCX or DbNameUnknown on failure, so a caller can
        ''' test it for emptiness before using the connection string.
        ''' </summary>
        Public ErrorCode As String
        Public ErrorMessage As String
        Public Sub New()
            Designation = String.Empty
            ConnectionString = String.Empty
            ' Plugin starts from a StringResourceCache value rather than empty; the full
            ' constructor below overwrites it with its argument.
            Plugin = StringResourceCache.GetString(-1393092583)
            Tables = 0
            Views = 0
            ErrorCode = String.Empty
            ErrorMessage = String.Empty
        End Sub

        Public Sub New(ByVal Me_Designation As String,
                        ByVal Me_ConnectionString As String,
                        ByVal Me_Plugin As String,
                        ByVal Me_Tables As Integer,
                        ByVal Me_Views As Integer,
                        ByVal Me_ErrorCode As String,
                        ByVal Me_ErrorMessage As String)
            Designation = Me_Designation
            ConnectionString = Me_ConnectionString
            Plugin = Me_Plugin
            Tables = Me_Tables
            Views = Me_Views
            ErrorCode = Me_ErrorCode
            ErrorMessage = Me_ErrorMessage
        End Sub
    End Class

#Region "IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call. The class holds no connection or other resource, so this flag
    ''' is the only state Dispose changes.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Pour détecter les appels redondants

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A repeat Dispose call returns here without further work.
        If Me.disposedValue Then Return
        Me.disposedValue = True
    End Sub

    ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle d'objet supprimable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ne changez pas ce code. Placez le code de nettoyage ci-dessus dans Dispose(disposing As Boolean).
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, because Dispose has already
        ' run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Builds the connection string, proves it by opening a connection, then counts base tables and
    ''' views through INFORMATION_SCHEMA on a second connection. Each failure returns early with its
    ''' own code: DBnoCX when the open fails, DbNameUnknown when a count query fails. On success
    ''' ErrorCode stays empty and Tables and Views hold the counts.
    ''' </summary>
    Public Function InitCX(ByVal aCX As CX_DESCRIPTION) As CX_SQL_Info
        Dim _CX As New CX_SQL_Info

        ' Example: Server "srv", Catalog "db", user "u", password "p" give
        ' "Server=srv;Database=db;User Id=u;Password=p". The string is stored before the test, so
        ' even a failed result carries it.
        _CX.ConnectionString = "Server=" & aCX.Server & ";Database=" & aCX.Catalog & ";User Id=" & aCX.Cx_User & ";Password=" & aCX.Cx_Pwd

        'Test Connection
        Using Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = _CX.ConnectionString
            Try
                ' Opening only proves that the server is reachable and the credentials work; the
                ' Using closes this connection straight away, and the counts below run on a
                ' separate one.
                Connection.Open()

            Catch ex As Exception
                ' Tables and Views are still 0 in this early result, so callers must read
                ' ErrorCode rather than the counts to detect failure.
                _CX.ErrorCode = "DBnoCX"
                _CX.ErrorMessage = "Error[" & _CX.ErrorCode & "] > " & ex.Message
                ' Assigning to the function name sets the return value, and Exit Function hands it
                ' back at once.
                InitCX = _CX
                Exit Function

            End Try
        End Using

        'Init
        Dim STR_SQL_Request As String = String.Empty

        Dim DBLISTE As New ArrayList

        ' This connection is never opened explicitly: SqlDataAdapter.Fill opens a closed
        ' connection itself and closes it again after each query.
        Dim CX As New SqlClient.SqlConnection

        Try

            ' The DataTable is replaced before the second query, so the view count does not land
            ' in a table that already holds the table count.
            Dim dbs As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            STR_SQL_Request = "SELECT COUNT(*) as NB_TABLES FROM INFORMATION_SCHEMA.Tables WHERE TABLE_TYPE = 'BASE TABLE'"
            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)

            CX.ConnectionString = _CX.ConnectionString
            da = New SqlClient.SqlDataAdapter(STR_SQL_Request, CX)
            da.Fill(dbs)
            ' COUNT(*) returns a single row. The check only guards the empty case, in which the
            ' count keeps its default of 0.
            If dbs.Rows.Count > 0 Then
                ' Item returns Object, and the assignment converts it to Integer implicitly.
                _CX.Tables = dbs.Rows(0).Item("NB_TABLES")
            End If

            STR_SQL_Request = "SELECT COUNT(*) as NB_VIEWS FROM INFORMATION_SCHEMA.Tables WHERE TABLE_TYPE = 'VIEW'"
            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
            dbs = New DataTable
            da = New SqlClient.SqlDataAdapter(STR_SQL_Request, CX)
            da.Fill(dbs)
            If dbs.Rows.Count > 0 Then
                _CX.Views = dbs.Rows(0).Item("NB_VIEWS")
            End If
        Catch ex As Exception
            ' Reached when the connection test passed but a count query failed. The counts
            ' gathered so far are kept in the result.
            _CX.ErrorCode = "DbNameUnknown"
            _CX.ErrorMessage = "Error[" & _CX.ErrorCode & "] > " & ex.Message
            InitCX = _CX
            Exit Function
        Finally
            ' Finally runs on both the early return and the normal path, so the second connection
            ' is disposed either way.
            CX.Dispose()
        End Try

        ' On success both counts are filled and ErrorCode is still empty.
        InitCX = _CX
    End Function

    ''' <summary>
    ''' Returns every row of INFORMATION_SCHEMA.TABLES, covering both tables and views, as JSON via
    ''' TableToJsonLimited. On failure ErrorCode is SqlReadSchema and JsonContent is empty, not "[]"
    ''' as in the list methods below.
    ''' </summary>
    Public Function GetDBSchematic(ByVal CX As CX_SQL_Info) As QueryAnswer
        Dim STR_SQL_Request As String = String.Empty
        ' The adapter is created before Try so that Finally never sees Nothing, even if an
        ' exception comes before the query adapter is built.
        Dim DA As New SqlClient.SqlDataAdapter
        GetDBSchematic = New QueryAnswer

        Try
            STR_SQL_Request = "SELECT * FROM INFORMATION_SCHEMA.TABLES"
            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)

            Dim m_DT As New DataTable
            ' Fill opens and closes this connection around the query; it is not opened here.
            Dim Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = CX.ConnectionString
            DA = New SqlClient.SqlDataAdapter(STR_SQL_Request, Connection)
            DA.Fill(m_DT)

            ' All columns of the schema view are serialized, including TABLE_TYPE, which lets a
            ' caller tell tables from views.
            GetDBSchematic.JsonContent = DataHelpers.TableToJsonLimited(m_DT)

        Catch ex As Exception
            GetDBSchematic.ErrorCode = "SqlReadSchema"
            GetDBSchematic.ErrorMessage = "Error[" & GetDBSchematic.ErrorCode & "] > " & ex.Message
            GetDBSchematic.JsonContent = String.Empty

        Finally
            DA.Dispose()
        End Try
        Return GetDBSchematic
    End Function

    ''' <summary>
    ''' Lists base tables only, with views filtered out. On failure JsonContent is "[]" with
    ''' ErrorCode SqlReadEntity, so it still parses as an empty JSON array.
    ''' </summary>
    Public Function GetListTable(ByVal CX As CX_SQL_Info) As QueryAnswer
        GetListTable = New QueryAnswer
        Try

            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter
                Dim STR_SQL_Request As String = "SELECT * FROM Information_Schema.Tables WHERE table_type = 'BASE TABLE';"
                ' Creating the command from the connection binds it to that connection before it
                ' is handed to the adapter.
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter
                STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                STR_Script_Command.CommandText = STR_SQL_Request

                ' Because the connection is opened explicitly, Fill leaves it open afterward; End
                ' Using closes it.
                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                ' The row set is serialized before the table and adapter are disposed.
                GetListTable.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            ' The list methods share SqlReadEntity, so a caller cannot tell from the code alone
            ' which one failed.
            GetListTable.JsonContent = "[]"
            GetListTable.ErrorCode = "SqlReadEntity"
            GetListTable.ErrorMessage = "Error[" & GetListTable.ErrorCode & "] > " & ex.Message
        End Try
        Return GetListTable
    End Function

    ''' <summary>
    ''' Returns name, data type, maximum length, default and nullability for each column of
    ''' Table_Name. Single quotes in the name are doubled so it stays inside the SQL string literal;
    ''' for example O'Hara becomes 'O''Hara'.
    ''' </summary>
    Public Function GetListColumns(ByVal CX As CX_SQL_Info, ByVal Table_Name As String) As QueryAnswer
        GetListColumns = New QueryAnswer
        Try

            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter

                ' The escaped name is substituted twice, once into each condition, and the tail of
                ' the statement comes from StringResourceCache.
                Dim STR_SQL_Request As String = "SELECT column_Name,data_type,character_maximum_length,column_default,is_nullable FROM INFORMATION_SCHEMA.Columns WHERE TABLE_NAME='" & Replace(Table_Name, "'", "''") & "' AND table_name='" & Replace(Table_Name, "'", "''") & StringResourceCache.GetString(-1393084702)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter
                STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                STR_Script_Command.CommandText = STR_SQL_Request

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                ' A table name that matches nothing yields an empty row set rather than an error.
                s_Adapter.Fill(s_DataTable)

                GetListColumns.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            GetListColumns.JsonContent = "[]"
            GetListColumns.ErrorCode = "SqlReadEntity"
            GetListColumns.ErrorMessage = "Error[" & GetListColumns.ErrorCode & "] > " & ex.Message
        End Try
        Return GetListColumns
    End Function

    ''' <summary>
    ''' Finds key columns whose constraint OBJECTPROPERTY reports as IsPrimaryKey, limited to
    ''' Table_Name. A table with no primary key returns an empty row set; a composite key returns
    ''' one row per column.
    ''' </summary>
    Public Function GetListPrimaryColumns(ByVal CX As CX_SQL_Info, ByVal Table_Name As String) As QueryAnswer
        GetListPrimaryColumns = New QueryAnswer
        Try

            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter

                ' OBJECT_ID needs a schema-qualified constraint name, hence CONSTRAINT_SCHEMA +
                ' '.' + QUOTENAME(CONSTRAINT_NAME). QUOTENAME brackets the name so that special
                ' characters in it still resolve.
                Dim STR_SQL_Request As String = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.KEY_COLUMN_USAGE WHERE OBJECTPROPERTY(OBJECT_ID(CONSTRAINT_SCHEMA + '.' + QUOTENAME(CONSTRAINT_NAME)), 'IsPrimaryKey') = 1 AND TABLE_NAME = '" & Replace(Table_Name, "'", "''") & StringResourceCache.GetString(-1393084702)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter
                STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                STR_Script_Command.CommandText = STR_SQL_Request

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                GetListPrimaryColumns.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            GetListPrimaryColumns.JsonContent = "[]"
            GetListPrimaryColumns.ErrorCode = "SqlReadEntity"
            GetListPrimaryColumns.ErrorMessage = "Error[" & GetListPrimaryColumns.ErrorCode & "] > " & ex.Message
        End Try
        Return GetListPrimaryColumns
    End Function

    ''' <summary>
    ''' Counts the rows of one table and returns the single nbrows value as JSON, so a caller reads
    ''' it as the first element's nbrows property.
    ''' </summary>
    Public Function GetNbRows(ByVal CX As CX_SQL_Info, ByVal Table_Name As String) As QueryAnswer
        GetNbRows = New QueryAnswer
        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter

                ' The name follows an opening bracket after EscapeBracketed doubles any ']' in it;
                ' for example my]table becomes my]]table.
                Dim STR_SQL_Request As String = "SELECT Count(*) as nbrows FROM [" & EscapeBracketed(Table_Name) & StringResourceCache.GetString(-1393084702)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter
                STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                STR_Script_Command.CommandText = STR_SQL_Request

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command
                s_Adapter.Fill(s_DataTable)
                GetNbRows.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)

                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using
        Catch ex As Exception
            ' A missing table raises an SQL error that ends here, with JsonContent "[]" and no
            ' count.
            GetNbRows.JsonContent = "[]"
            GetNbRows.ErrorCode = "SqlReadEntity"
            GetNbRows.ErrorMessage = "Error[" & GetNbRows.ErrorCode & "] > " & ex.Message
        End Try
        Return GetNbRows
    End Function

    ''' <summary>
    ''' Creates a table with an IDENTITY(1,1) int ID column and a primary key chosen by Table_Type.
    ''' Standard keys on ID alone, Counter_Audit keys on ID, AuditCounter, ValidityEndDate and
    ''' ValidityStartDate, and Counter and Audit take their key text from StringResourceCache
    ''' fragments. Other Table_Type values add no constraint, and the type strings are matched
    ''' exactly.
    ''' </summary>
    Public Function AddTable(ByVal CX As CX_SQL_Info, ByVal Table_Name As String, ByVal Table_Type As String) As QueryAnswer
        AddTable = New QueryAnswer
        Dim STR_SQL_Request As String
        ' Escaped once here. The escaped form is reused in the constraint name, so the table a]b
        ' gives [a]]b] and [PK_a]]b].
        Table_Name = EscapeBracketed(Table_Name)

        'INIT de la commande
        Try
            Using CXX As New SqlClient.SqlConnection(CX.ConnectionString)
                Dim SqlAdapter As New SqlClient.SqlDataAdapter
                STR_SQL_Request = "CREATE TABLE [" & Table_Name & "] ("

                'Add column ID Key
                STR_SQL_Request &= "[ID] [int] IDENTITY(1, 1),"

                If Table_Type = "Standard" Then
                    STR_SQL_Request &= " CONSTRAINT [PK_" & Table_Name & "] Primary Key  ([ID])"
                ElseIf Table_Type = "Counter" Then
                    STR_SQL_Request &= " CONSTRAINT [PK_" & Table_Name & StringResourceCache.GetString(-1393097884) & Table_Name & StringResourceCache.GetString(-1393097958)
                ElseIf Table_Type = "Audit" Then
                    STR_SQL_Request &= " CONSTRAINT [PK_" & Table_Name & StringResourceCache.GetString(-1393098537) & Table_Name & StringResourceCache.GetString(-1393097958)
                ElseIf Table_Type = "Counter_Audit" Then
                    STR_SQL_Request &= " CONSTRAINT [PK_" & Table_Name & "] Primary Key  ([ID], [AuditCounter], [ValidityEndDate], [ValidityStartDate])"
                End If

                STR_SQL_Request &= ")"
                Using SqlCommand As New SqlClient.SqlDataAdapter(DataHelpers.CollapseWhitespace(STR_SQL_Request), CXX)
                    Using tmp_Com As New SqlClient.SqlCommand(DataHelpers.CollapseWhitespace(STR_SQL_Request))
                        tmp_Com.Connection = CXX
                        CXX.Open()
                        ' ExecuteNonQuery runs the CREATE TABLE. Any SQL error, such as a name
                        ' already in use, is caught below as SqlAddTable.
                        tmp_Com.ExecuteNonQuery()
                        CXX.Close()
                    End Using
                End Using
            End Using

            ' Empty JsonContent signals success while the failure path sets "[]", so callers must
            ' test ErrorCode rather than the content.
            AddTable.JsonContent = String.Empty

        Catch ex As Exception
            AddTable.JsonContent = "[]"
            AddTable.ErrorCode = "SqlAddTable"
            AddTable.ErrorMessage = "Error[" & AddTable.ErrorCode & "] > " & ex.Message
            ' Both paths return AddTable, because the function-name variable holds the result when
            ' the function ends.
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds one CREATE TABLE from a field list: an IDENTITY ID, a ValidityStartDate defaulting to
    ''' GETDATE(), a ValidityEndDate defaulting to 99991231, then one column per '@'-separated
    ''' record of ';'-separated parts. A record flagged primary makes the key that field plus both
    ''' validity dates; without one, no primary key is declared. Records naming a referenced table
    ''' add foreign-key text after the column list is closed.
    ''' </summary>
    Public Function CreateFullTable(ByVal CX As CX_SQL_Info, ByVal NewTableName As String, ByVal Fields As String) As QueryAnswer
        CreateFullTable = New QueryAnswer
        Dim STR_SQL_Request As String

        Try
            NewTableName = EscapeBracketed(NewTableName)

            'INIT de la commande
            STR_SQL_Request = "CREATE TABLE [" & NewTableName & "] ("

            'Add column ID Key
            STR_SQL_Request &= "[ID] [int] IDENTITY(1, 1),"

            'Add de l'audit
            STR_SQL_Request &= "[ValidityStartDate] [datetime] NOT NULL DEFAULT GETDATE(), [ValidityEndDate] [datetime] NOT NULL DEFAULT '99991231',"

            'Décomposition des données à insérer
            '_ITEM_;_ENTITY_;_FIELDS_;_TYPE_;_DEFAULT_VALUE_;
            '@P_ItemValue;PE_Name;PE_Type;PE_Size;PE_DefaultValue@
            Dim Split_Fields() As String = Fields.Split(New Char() {CChar("@")})

            ' Keeps only the last record flagged primary, so several flags still yield a single
            ' key column.
            Dim Primary_Field As String = String.Empty
            Dim sqlFkeyString As String = String.Empty
            Dim Subargs() As String
            ' Parts by index: 0 column name, 1 SQL type, 2 size or MAX, 3 NOT NULL flag, 4
            ' referenced table, 5 primary flag. The record "Code;varchar;20;True;;True" gives a
            ' NOT NULL varchar column Code of size 20 that becomes the key field. A record with
            ' fewer than six parts makes the index read throw, and the error ends as SqlAddTable.
            For i = 0 To Split_Fields.Count - 1
                ' Empty pieces come from a leading, trailing or doubled '@', as in the @...@
                ' layout above, and are skipped.
                If Split_Fields(i) = String.Empty Then
                    Continue For
                End If
                Subargs = Split_Fields(i).Split(New Char() {CChar(";")})
                ' The column name and the referenced table are bracket-escaped; the type in part 1
                ' goes in as given.
                Subargs(0) = EscapeBracketed(Subargs(0))
                If Subargs.Length > 4 Then
                    Subargs(4) = EscapeBracketed(Subargs(4))
                End If

                'Find primary field
                If Subargs(5) = "True" Then
                    Primary_Field = Subargs(0)
                End If

                ' Every column gets the SQL_Latin1_General_CP1_CI_AS collation, whatever its type.
                STR_SQL_Request &= StringResourceCache.GetString(-1393083036) & Subargs(0) & "] " & Subargs(1) & " COLLATE SQL_Latin1_General_CP1_CI_AS "

                ' A size of "MAX" adds no parenthesised size. Any other value is reduced to a
                ' number by Val, so "abc" becomes 0 and "12x" becomes 12.
                If Subargs(2) <> "MAX" Then
                    STR_SQL_Request &= " (" & Val(Subargs(2)).ToString & ")"
                End If

                STR_SQL_Request &= StringResourceCache.GetString(-1393090524)

                ' Compared case-insensitively, so "TRUE", "true" and "True" all give NOT NULL; any
                ' other value, including empty, gives NULL.
                If Subargs(3).ToLower = "True".ToLower Then
                    STR_SQL_Request &= "NOT NULL"
                Else
                    STR_SQL_Request &= "NULL"
                End If
                ' Every column ends with a comma. The branch after the loop either follows that
                ' comma with the key constraint or trims it off.
                STR_SQL_Request &= ","

                ' Foreign-key text is gathered separately and appended only after the table's
                ' column list is closed.
                If Subargs(4) <> String.Empty Then
                    sqlFkeyString &= StringResourceCache.GetString(-1393098718) & NewTableName & StringResourceCache.GetString(-1393098692) & NewTableName & StringResourceCache.GetString(-1393098277) & Subargs(0) & StringResourceCache.GetString(-1393098269) & Subargs(4) & StringResourceCache.GetString(-1393098250) & Subargs(0) & "]"
                End If

            Next i

            If Primary_Field <> String.Empty Then
                ' Example: key field Code in table T gives CONSTRAINT [PK_T] Primary Key ([Code],
                ' [ValidityEndDate], [ValidityStartDate]). Because both dates are part of the key,
                ' the same Code value can appear in more than one row as long as the date pairs
                ' differ.
                STR_SQL_Request &= "CONSTRAINT [PK_" & NewTableName & "] Primary Key  ([" & Primary_Field & "], [ValidityEndDate], [ValidityStartDate])"
                STR_SQL_Request &= ")"
            Else
                ' The last character here is always a comma, because the validity column text ends
                ' with one even when no fields were given. It is replaced by ')'.
                STR_SQL_Request = STR_SQL_Request.Substring(0, STR_SQL_Request.Length - 1) & ")"
            End If

            STR_SQL_Request &= sqlFkeyString
            ' The extra closing parenthesis is added only when some foreign-key text was appended.
            If sqlFkeyString <> String.Empty Then STR_SQL_Request &= ")"

            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)

            Dim s_DataTable As New DataTable
            Dim Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = CX.ConnectionString
            Using s_Adapter As New SqlClient.SqlDataAdapter(STR_SQL_Request, Connection)
                Using Description_Command As New SqlClient.SqlCommand(STR_SQL_Request)
                    Description_Command.Connection = Connection
                    Connection.Open()
                    ' The whole statement runs as one batch, so a bad field definition fails the
                    ' entire CREATE and no partial table is left behind.
                    Description_Command.ExecuteNonQuery()
                    Connection.Close()
                End Using
            End Using

            CreateFullTable.JsonContent = String.Empty

        Catch ex As Exception
            CreateFullTable.JsonContent = "[]"
            CreateFullTable.ErrorCode = "SqlAddTable"
            CreateFullTable.ErrorMessage = "Error[" & CreateFullTable.ErrorCode & "] > " & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Drops one table by its bracketed, escaped name. Any SQL error, such as a table that does not
    ''' exist or is referenced by a foreign key, returns ErrorCode DelTable with JsonContent "[]".
    ''' Success leaves JsonContent empty.
    ''' </summary>
    Public Function DelTable(ByVal CX As CX_SQL_Info, ByVal Table_Name As String) As QueryAnswer
        DelTable = New QueryAnswer

        Try
            'INIT de la commande
            Dim STR_SQL_Request As String
            Table_Name = EscapeBracketed(Table_Name)

            STR_SQL_Request = "DROP TABLE [" & Table_Name & "]"
            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)

            Dim Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = CX.ConnectionString
            Using s_Adapter As New SqlClient.SqlDataAdapter(STR_SQL_Request, Connection)
                Using Description_Command As New SqlClient.SqlCommand(STR_SQL_Request)
                    Description_Command.Connection = Connection
                    Connection.Open()
                    Description_Command.ExecuteNonQuery()
                    Connection.Close()
                End Using
            End Using

            ' Same success convention as AddTable: an empty JsonContent, with ErrorCode left
            ' unset.
            DelTable.JsonContent = String.Empty

        Catch ex As Exception
            DelTable.JsonContent = "[]"
            DelTable.ErrorCode = "DelTable"
            DelTable.ErrorMessage = "Error[" & DelTable.ErrorCode & "] > " & ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Reads Columns as a JSON array of eCOLUMN and turns each item into ALTER TABLE statements.
    ''' Add adds a column with its type, nullability and an optional default; Delete drops it;
    ''' Update alters its type and nullability and can add a default. Other ColumnAction values
    ''' produce no text. All statements are joined into one batch, which runs first between two
    ''' StringResourceCache commands and then again on its own.
    ''' </summary>
    Public Function UpdateColumns(ByVal CX As CX_SQL_Info, ByVal Table_Name As String, ByVal Columns As String) As QueryAnswer
        UpdateColumns = New QueryAnswer
        ' Deserialization sits outside the Try, so malformed JSON throws to the caller instead of
        ' producing SqlUpdateColumns.
        Dim ListOfColumns() As eCOLUMN = JsonConvert.DeserializeObject(Of eCOLUMN())(Columns)
        Dim aColumn As eCOLUMN
        Dim STR_SQL_Request As String = String.Empty

        Try

            Dim theColumn As New DataColumn
            Table_Name = EscapeBracketed(Table_Name)
            For index = 0 To ListOfColumns.Length - 1
                aColumn = ListOfColumns(index)
                Dim Column_Name As String = EscapeBracketed(aColumn.ColumnName)

                If aColumn.ColumnAction = "Add" Then
                    ' Example: table T with column Qty, type int, nullable "false" and default 0
                    ' yields an ADD for [Qty] with the type from FormatColumnType and NOT NULL,
                    ' then ALTER TABLE [T] ADD DEFAULT (0) FOR [Qty].
                    STR_SQL_Request &= "ALTER TABLE [" & Table_Name & "] ADD [" & Column_Name & StringResourceCache.GetString(-1393090524)
                    STR_SQL_Request += FormatColumnType(aColumn.ColumnType, aColumn.ColumnSize)
                    ' Here "true" in any case makes the column NULL, and every other value makes
                    ' it NOT NULL, which is the reverse of CreateFullTable's flag. A Nothing
                    ' ColumnNullable makes ToUpper throw, and that error ends as SqlUpdateColumns.
                    If aColumn.ColumnNullable.ToUpper = "TRUE" Then
                        STR_SQL_Request &= "NULL"
                    Else
                        STR_SQL_Request &= "NOT NULL"
                    End If
                    STR_SQL_Request &= ";"
                    ' The default goes in unquoted inside parentheses, so a string default must
                    ' arrive with its own quotes, such as 'N/A'. In VB a Nothing default compares
                    ' equal to String.Empty and is skipped.
                    If aColumn.ColumnDefault <> String.Empty Then
                        STR_SQL_Request &= "ALTER TABLE [" & Table_Name & "] ADD DEFAULT (" & aColumn.ColumnDefault & ") FOR [" & Column_Name & "]"
                    End If
                ElseIf aColumn.ColumnAction = "Delete" Then
                    ' Delete needs only the column name; type, size, nullability and default are
                    ' ignored.
                    STR_SQL_Request &= "ALTER TABLE [" & Table_Name & "] DROP COLUMN [" & Column_Name & "]"
                ElseIf aColumn.ColumnAction = "Update" Then
                    ' ALTER COLUMN needs the complete column definition, so Update sends the type,
                    ' size and nullability again.
                    STR_SQL_Request &= "ALTER TABLE [" & Table_Name & "] ALTER COLUMN [" & Column_Name & "] "
                    STR_SQL_Request += FormatColumnType(aColumn.ColumnType, aColumn.ColumnSize)
                    If aColumn.ColumnNullable.ToUpper = "TRUE" Then
                        STR_SQL_Request &= "NULL"
                    Else
                        STR_SQL_Request &= "NOT NULL"
                    End If
                    STR_SQL_Request &= ";"
                    If aColumn.ColumnDefault <> String.Empty Then
                        STR_SQL_Request &= "ALTER TABLE [" & Table_Name & "] ADD DEFAULT (" & aColumn.ColumnDefault & ") FOR [" & Column_Name & "]"
                    End If
                End If
            Next

            STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)

            Dim Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = CX.ConnectionString
            ' One command and one connection serve both runs; the connection is opened and closed
            ' around each.
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand
            command.Connection = Connection
            command.CommandType = CommandType.Text

            Try
                command.Connection.Open()
                ' The batch runs between two StringResourceCache commands on the same open
                ' connection. An error from any of the three goes to SQLAlterTable and returns
                ' before the second run.
                command.CommandText = StringResourceCache.GetString(-1393094679)
                command.ExecuteNonQuery()

                command.CommandText = STR_SQL_Request
                command.ExecuteNonQuery()
                command.CommandText = StringResourceCache.GetString(-1393094658)
                command.ExecuteNonQuery()

                command.Connection.Close()
            Catch ex As Exception
                command.Connection.Close()
                ' JsonContent is "[]" on this path, matching the other failure returns.
                UpdateColumns.JsonContent = "[]"
                UpdateColumns.ErrorCode = "SQLAlterTable"
                UpdateColumns.ErrorMessage = "Error[" & UpdateColumns.ErrorCode & "] > " & ex.Message
                Return UpdateColumns
            End Try

            ' The second run of the same batch is reached only when the first run raised no error.
            Try
                command.Connection.Open()
                command.CommandText = STR_SQL_Request
                command.ExecuteNonQuery()
                command.Connection.Close()
            Catch ex As Exception
                command.Connection.Close()
                UpdateColumns.JsonContent = "[]"
                UpdateColumns.ErrorCode = "SQLAlterTable"
                UpdateColumns.ErrorMessage = "Error[" & UpdateColumns.ErrorCode & "] > " & ex.Message
                Return UpdateColumns
            End Try

            ' Success leaves JsonContent empty. SQLAlterTable marks a failed run, while
            ' SqlUpdateColumns marks an error while building the statements.
            UpdateColumns.JsonContent = String.Empty

        Catch exp As Exception
            UpdateColumns.JsonContent = "[]"
            UpdateColumns.ErrorCode = "SqlUpdateColumns"
            UpdateColumns.ErrorMessage = "Error[" & UpdateColumns.ErrorCode & "] > " & exp.Message
            Exit Function
        End Try

        Return UpdateColumns
    End Function

    ''' <summary>
    ''' Doubles each ']' so a name stays inside a [...] identifier; for example a]b becomes a]]b,
    ''' written as [a]]b]. Nothing becomes an empty string, which the callers wrap as [].
    ''' </summary>
    Private Shared Function EscapeBracketed(ByVal name As String) As String
        If name Is Nothing Then Return String.Empty
        Return name.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Maps a type name to the text used in ALTER TABLE. "bigint identity" becomes plain bigint, so
    ''' the identity part is dropped. Names matched against StringResourceCache strings either pass
    ''' through unchanged or map to another resource string, and six of them get the size appended
    ''' as "type (size)". Unmatched types pass through unchanged. Select Case compares the Object
    ''' against strings, so ColumnType must convert to a string.
    ''' </summary>
    Private Function FormatColumnType(ByVal ColumnType As Object, ByVal ColumnSize As Object) As Object
        Select Case ColumnType
            Case "bigint"
                FormatColumnType = ColumnType
            Case "bigint identity"
                FormatColumnType = "bigint"
            Case "binary"
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393090022)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094650)
                FormatColumnType = StringResourceCache.GetString(-1393094825)
            Case StringResourceCache.GetString(-1393090005)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393090036)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094205)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094181)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094159)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094265)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393089995)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094232)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094210)
                FormatColumnType = ColumnType
            Case StringResourceCache.GetString(-1393094314)
                ' For size 50 the result is the type name followed by " (50)". A Nothing
                ' ColumnSize makes ToString throw, and the caller's Try turns that into
                ' SqlUpdateColumns.
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"
            Case StringResourceCache.GetString(-1393094286)
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"
            Case StringResourceCache.GetString(-1393094398)
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"
            Case StringResourceCache.GetString(-1393090502)
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"
            Case StringResourceCache.GetString(-1393094357)
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"
            Case StringResourceCache.GetString(-1393089543)
                FormatColumnType = ColumnType + " (" + ColumnSize.ToString() + ")"

            Case Else
                FormatColumnType = ColumnType
        End Select
    End Function

    ''' <summary>
    ''' Turns a multi-line script into ';'-separated commands and runs them in order on one
    ''' connection. Lines starting with -- and blank lines are dropped, a line reading GO becomes a
    ''' ';' boundary, and all other lines are joined with spaces. When Exec is False the run is
    ''' wrapped between two StringResourceCache commands; when it is True the commands run on their
    ''' own.
    ''' </summary>
    Public Function CheckExecSqlScript(ByVal CX As CX_SQL_Info, ByVal Script As String, ByVal Exec As Boolean) As QueryAnswer
        CheckExecSqlScript = New QueryAnswer
        Dim s_Cmd As SqlClient.SqlCommand
        Dim s As Integer
        Dim myline As String
        Dim ic As String
        Dim Lignes() As String
        Dim Cmds() As String

        Try
            ' The script is split on line feed only, so a carriage return stays at the end of each
            ' piece.
            Lignes = Script.Split(New Char() {ControlChars.Lf})

            myline = String.Empty
            For s = 0 To Lignes.Length - 1
                ic = CStr(Lignes.GetValue(s))

                ' Only lines whose first two characters are -- are dropped. An indented comment,
                ' or -- after code, stays in the joined text.
                If ic.IndexOf("--") = 0 Then
                    'La ligne commence par -- donc c'est un commentaire,
                    'on ne traite pas
                    Continue For
                End If
                'c'est une ligne vide
                If Trim(ic) = String.Empty Then
                    Continue For
                End If

                ' Example: the lines "CREATE TABLE A (X int)", "GO" and "SELECT 1" become "CREATE
                ' TABLE A (X int) ;SELECT 1 ", which then splits into two commands.
                If Trim(ic).ToUpper = "GO" Then
                    myline &= ";"
                    Continue For
                End If

                'c'est une ligne avec du code
                myline &= ic & " "
            Next

            myline = DataHelpers.CollapseWhitespace(myline)

            Dim Connection As New SqlClient.SqlConnection
            Connection.ConnectionString = CX.ConnectionString
            s_Cmd = New SqlClient.SqlCommand

            s_Cmd.Connection = Connection
            s_Cmd.CommandType = CommandType.Text

            ' Every ';' is a boundary, including semicolons written in the script itself and any
            ' inside quoted text.
            Cmds = myline.Split(New Char() {CChar(";")})
            Try
                s_Cmd.Connection.Open()

                If Not Exec Then
                    s_Cmd.CommandText = StringResourceCache.GetString(-1393094679)
                    s_Cmd.ExecuteNonQuery()
                End If

                For s = 0 To Cmds.Length - 1
                    s_Cmd.CommandText = CType(Cmds.GetValue(s), String)
                    ' Empty pieces, such as the one after a final ';' or between two GO lines, are
                    ' not sent.
                    If s_Cmd.CommandText <> String.Empty Then
                        s_Cmd.ExecuteNonQuery()
                    End If
                Next
                ' When an earlier command throws, the exception jumps to the Catch, so this
                ' closing command does not run.
                If Not Exec Then
                    s_Cmd.CommandText = StringResourceCache.GetString(-1393094658)
                    s_Cmd.ExecuteNonQuery()
                End If

                s_Cmd.Connection.Close()

                ' Empty JsonContent marks success, as in the other DDL methods.
                CheckExecSqlScript.JsonContent = String.Empty

            Catch ex As Exception
                CheckExecSqlScript.JsonContent = "[]"
                CheckExecSqlScript.ErrorCode = "SQLExecSqlScript"
                CheckExecSqlScript.ErrorMessage = "Error[" & CheckExecSqlScript.ErrorCode & "] > " & ex.Message
                Exit Function

            Finally
                ' Finally disposes the command on both success and failure.
                s_Cmd.Dispose()

            End Try

        Catch ex As Exception
            ' The outer handler catches errors raised before the connection is used; for example,
            ' a Nothing Script makes Split throw.
            CheckExecSqlScript.JsonContent = "[]"
            CheckExecSqlScript.ErrorCode = "SQLExecSqlScript"
            CheckExecSqlScript.ErrorMessage = "Error[" & CheckExecSqlScript.ErrorCode & "] > " & ex.Message
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on RequestType. "Select" and "Select All" fill a DataTable and return it as JSON,
    ''' with nolimit choosing TableToJson over TableToJsonLimited. "Update", "Insert" and "Delete"
    ''' run ExecuteNonQuery and return the affected count. Any other RequestType returns an empty
    ''' QueryAnswer without touching the database.
    ''' </summary>
    Public Function ExecSqlRequest(ByVal CX As CX_SQL_Info, ByVal Request As String, ByVal RequestType As String, ByVal nolimit As Boolean) As QueryAnswer
        ExecSqlRequest = New QueryAnswer
        Dim s_Adapter As New SqlClient.SqlDataAdapter
        Dim STR_SQL_Request As String

        Try
            STR_SQL_Request = DataHelpers.CollapseWhitespace(Request)
            If RequestType = "Select" Or RequestType = "Select All" Then
                Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                    Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                    Dim s_DataTable As New DataTable
                    s_Adapter = New SqlClient.SqlDataAdapter
                    STR_Script_Command.CommandText = STR_SQL_Request

                    Connection.Open()
                    s_Adapter.SelectCommand = STR_Script_Command

                    s_Adapter.Fill(s_DataTable)
                    ' Only nolimit decides which serializer is used; "Select" and "Select All"
                    ' behave the same.
                    If nolimit Then
                        ExecSqlRequest.JsonContent = DataHelpers.TableToJson(s_DataTable)
                    Else
                        ExecSqlRequest.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                    End If
                    s_DataTable.Dispose()
                    s_Adapter.Dispose()

                End Using
            ElseIf RequestType = "Update" Or RequestType = "Insert" Or RequestType = "Delete" Then
                Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                    Using s_Cmd As New SqlClient.SqlCommand(STR_SQL_Request)
                        s_Cmd.Connection = Connection
                        Connection.Open()
                        Dim r As Integer = s_Cmd.ExecuteNonQuery()
                        Connection.Close()
                        ' Example: an UPDATE touching 3 rows yields [{ "RCount": 3 }].
                        ' ExecuteNonQuery returns -1 for statements that report no row count.
                        ExecSqlRequest.JsonContent = "[{ ""RCount"": " & r.ToString & " }]"

                    End Using
                End Using
            End If

        Catch ex As Exception
            ' Failures share SqlReadEntity with the read methods, whatever the RequestType.
            ExecSqlRequest.JsonContent = "[]"
            ExecSqlRequest.ErrorCode = "SqlReadEntity"
            ExecSqlRequest.ErrorMessage = "Error[" & ExecSqlRequest.ErrorCode & "] > " & ex.Message
        End Try
        Return ExecSqlRequest
    End Function

    ''' <summary>
    ''' Reads a table in one of two modes. When from and size are both empty it selects all rows
    ''' plus a constant _csv_num_line_ and, if any row exists, returns only the first row's CONTENU
    ''' value with InfoMessage "DATAMODE : flat". Otherwise it parses from and size as integers and
    ''' returns that page ordered by ID, numbered by Row_number.
    ''' </summary>
    Public Function getFullCSV(ByVal CX As CX_SQL_Info, ByVal Table As String, ByVal RequestType As String, ByVal from As String, ByVal size As String) As QueryAnswer
        Dim STR_SQL_Request As String = String.Empty
        Dim DA As New SqlClient.SqlDataAdapter

        getFullCSV = New QueryAnswer

        Try
            Using CXX As New SqlClient.SqlConnection(CX.ConnectionString)
                Dim dtX As New DataTable
                DA = New SqlClient.SqlDataAdapter
                Dim Scmdx As SqlClient.SqlCommand = CXX.CreateCommand

                ' The flat mode needs both values empty; if only one is empty, parsing below
                ' throws.
                If from = String.Empty And size = String.Empty Then
                    STR_SQL_Request = "SELECT *,0 as _csv_num_line_ FROM " & Table
                    STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                    Scmdx.CommandText = STR_SQL_Request

                    CXX.Open()
                    DA.SelectCommand = Scmdx
                    DA.Fill(dtX)
                    If dtX.Rows.Count > 0 Then
                        getFullCSV.InfoMessage = "DATAMODE : flat"
                        ' The table is expected to have a CONTENU column. Only the first row's
                        ' value is returned, as plain text rather than a JSON array.
                        getFullCSV.JsonContent = dtX.Rows(0).Item("CONTENU").ToString

                        dtX.Dispose()
                        DA.Dispose()
                        ' Returning here ends the Using, which closes the connection, and then
                        ' runs the Finally.
                        Return getFullCSV
                    End If
                End If

                ' Reached with empty from and size when the flat query found no rows; Long.Parse
                ' then throws on the empty string and the error becomes SqlGetFullCSV. The
                ' invariant Integer style accepts only an optional sign and digits with
                ' surrounding whitespace, so "10" passes while "1,000" fails.
                Dim fromRows As Long = Long.Parse(from, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                Dim sizeRows As Long = Long.Parse(size, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
                ' Example: from 100 and size 50 give OFFSET 100 ROWS FETCH NEXT 50 ROWS ONLY,
                ' meaning rows 101 to 150 in ID order, with _csv_num_line_ 101 to 150 because
                ' Row_number uses the same ID order. Table goes in without brackets or escaping,
                ' so it must already be a valid table reference with an ID column.
                STR_SQL_Request = "SELECT *,Row_number() over (ORDER BY A.ID) as _csv_num_line_ FROM " & Table & " A ORDER BY ID OFFSET " & fromRows.ToString(Globalization.CultureInfo.InvariantCulture) & " ROWS FETCH NEXT " & sizeRows.ToString(Globalization.CultureInfo.InvariantCulture) & " ROWS ONLY"
                STR_SQL_Request = DataHelpers.CollapseWhitespace(STR_SQL_Request)
                Scmdx.CommandText = STR_SQL_Request

                CXX.Open()
                DA.SelectCommand = Scmdx
                DA.Fill(dtX)
                ' InfoMessage is cleared so callers can tell a paged result from the flat mode.
                getFullCSV.InfoMessage = String.Empty
                getFullCSV.JsonContent = DataHelpers.TableToJsonLimited(dtX)

                dtX.Dispose()
                DA.Dispose()
            End Using

        Catch ex As Exception
            getFullCSV.ErrorCode = "SqlGetFullCSV"
            ' Unlike the other methods, the message carries the full exception text including the
            ' stack trace, passed through DataHelpers.SanitizeText. JsonContent is left unset.
            getFullCSV.ErrorMessage = DataHelpers.SanitizeText(ex.Message & vbNewLine & ex.ToString)
            Return getFullCSV
        Finally
            ' On the normal path DA may already be disposed; disposing a DataAdapter a second time
            ' has no effect.
            DA.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Bulk-loads a delimited text file into TableName within one transaction. Match lists column
    ''' pairs as '@'-separated records "tableColumn;fileColumn;position", and records without
    ''' exactly three parts are ignored. The file is read by CsvReader with the given separator and
    ''' header flag and streamed through SqlBulkCopy. Success commits and leaves JsonContent unset;
    ''' a failure during the copy rolls back and returns SQLInsertData.
    ''' </summary>
    Public Function InsertData(ByVal CX As CX_SQL_Info, ByVal TableName As String, ByVal Match As String, ByVal Separator As String, ByVal Header As Boolean, ByVal Guid_Company As String, ByVal Path As String) As QueryAnswer
        InsertData = New QueryAnswer

        Try
            Dim Connection As New SqlClient.SqlConnection(CX.ConnectionString)

            Try
                Connection.Open()
            Catch ex As Exception
                InsertData.ErrorCode = "SQLInsertData"
                InsertData.ErrorMessage = "Error[" & InsertData.ErrorCode & "] > " & ex.Message
                ' An open failure returns before the transaction exists, so there is nothing to
                ' roll back.
                Exit Function
            End Try

            Dim COL_TEMP_ARRAY As MATCHING
            Dim COL_ARRAY As New ArrayList
            Try
                ' Example: "ID;Id;0@Name;Nom;1" gives two pairs, table column ID from file column
                ' Id and table column Name from file column Nom.
                For Each Partie As String In Match.Split(CChar("@"))
                    COL_TEMP_ARRAY = New MATCHING
                    Dim spl() As String = Partie.Split(CChar(";"))
                    If spl.Length = 3 Then
                        COL_TEMP_ARRAY.COLDATA = spl(0)
                        COL_TEMP_ARRAY.COLFILE = spl(1)
                        COL_TEMP_ARRAY.COLFILEPOS = spl(2)

                        COL_ARRAY.Add(COL_TEMP_ARRAY)
                    End If

                Next

            Catch ex As Exception
                InsertData.ErrorCode = "SQLInsertData"
                InsertData.ErrorMessage = "Error[" & InsertData.ErrorCode & "] > " & ex.Message
                Exit Function
            End Try

            'Manage transaction
            Dim transaction As SqlClient.SqlTransaction = Connection.BeginTransaction
            ' CChar keeps only the first character of Separator, so ";;" acts as ";".
            Dim Separator_Char = CChar(Separator)
            Try
                Using sr As New StreamReader(Path)
                    Dim csv As LumenWorks.Framework.IO.Csv.CsvReader = New LumenWorks.Framework.IO.Csv.CsvReader(sr, Header, Separator_Char)
                    ' Short rows get Nothing for the missing fields instead of raising a parse
                    ' error.
                    csv.MissingFieldAction = LumenWorks.Framework.IO.Csv.MissingFieldAction.ReplaceByNull

                    ' KeepIdentity writes identity values from the file instead of letting the
                    ' table generate them. Passing the transaction ties the copy to the commit or
                    ' rollback below.
                    Dim bulkCopy As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(Connection, SqlClient.SqlBulkCopyOptions.KeepIdentity, transaction)
                    ' Indique la table cible
                    bulkCopy.EnableStreaming = True
                    bulkCopy.DestinationTableName = TableName

                    ' Gere le mapping entre les colonnes
                    For Each element In COL_ARRAY
                        ' Mappings are added only when the file has a header, because they match
                        ' file columns by name. Without a header no mappings are set, and
                        ' SqlBulkCopy then maps columns by position.
                        If Header Then
                            bulkCopy.ColumnMappings.Add(element.COLFILE, element.COLDATA)
                        End If
                    Next
                    bulkCopy.WriteToServer(csv)
                    ' The commit comes only after WriteToServer has consumed the whole file, so
                    ' rows are kept all together or not at all.
                    transaction.Commit()
                End Using

            Catch ex As Exception
                ' Rollback undoes every row written so far, so a failure partway through the file
                ' leaves the table unchanged.
                transaction.Rollback()
                InsertData.ErrorCode = "SQLInsertData"
                InsertData.ErrorMessage = "Error[" & InsertData.ErrorCode & "] > " & ex.Message
                Exit Function
            Finally
                ' The connection is closed after both commit and rollback.
                Connection.Close()
            End Try

        Catch ex As Exception
            ' The outer handler catches errors outside the inner blocks, such as a Nothing Match
            ' or Separator, under its own code SQLInsertDataEx.
            InsertData.JsonContent = "[]"
            InsertData.ErrorCode = "SQLInsertDataEx"
            InsertData.ErrorMessage = "Error[" & InsertData.ErrorCode & "] > " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Runs a caller-supplied query as given and returns its rows via TableToJsonLimited. Failures
    ''' give "[]" and SqlReadEntity, the same shape as the list methods.
    ''' </summary>
    Public Function Select_Query(ByVal CX As CX_SQL_Info, ByVal Request As String) As QueryAnswer
        Select_Query = New QueryAnswer
        Dim s_Adapter As New SqlClient.SqlDataAdapter

        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(Request)

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                Select_Query.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            Select_Query.JsonContent = "[]"
            Select_Query.ErrorCode = "SqlReadEntity"
            Select_Query.ErrorMessage = "Error[" & Select_Query.ErrorCode & "] > " & ex.Message
        End Try
        Return Select_Query
    End Function

    ''' <summary>
    ''' Runs a caller-supplied statement with ExecuteNonQuery. The affected count is not read, so
    ''' JsonContent is [{ "RCount": -1 }] on both success and failure, and only ErrorCode tells the
    ''' outcome.
    ''' </summary>
    Public Function Update_Query(ByVal CX As CX_SQL_Info, ByVal Request As String) As QueryAnswer
        Update_Query = New QueryAnswer

        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter

                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(Request)

                Connection.Open()
                STR_Script_Command.ExecuteNonQuery()
                Connection.Close()

                Update_Query.JsonContent = "[{ ""RCount"": -1 }]"

                s_Adapter.Dispose()
            End Using
        Catch ex As Exception
            Update_Query.JsonContent = "[{ ""RCount"": -1 }]"
            Update_Query.ErrorCode = "SqlReadEntity"
            Update_Query.ErrorMessage = "Error[" & Update_Query.ErrorCode & "] > " & ex.Message
        End Try
        Return Update_Query
    End Function

    ''' <summary>
    ''' Same flow as Update_Query, but failures are reported as SqlInsertEntity. RCount is -1 in
    ''' both cases.
    ''' </summary>
    Public Function Insert_Query(ByVal CX As CX_SQL_Info, ByVal Request As String) As QueryAnswer
        Insert_Query = New QueryAnswer

        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter

                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(Request)
                Connection.Open()
                STR_Script_Command.ExecuteNonQuery()
                Connection.Close()

                Insert_Query.JsonContent = "[{ ""RCount"": -1 }]"
                s_Adapter.Dispose()
            End Using
        Catch ex As Exception
            Insert_Query.JsonContent = "[{ ""RCount"": -1 }]"
            Insert_Query.ErrorCode = "SqlInsertEntity"
            Insert_Query.ErrorMessage = "Error[" & Insert_Query.ErrorCode & "] > " & ex.Message
        End Try
        Return Insert_Query
    End Function

    ''' <summary>
    ''' Parses Search as a JSON array of objects with name and value properties, builds a column
    ''' list and an AND-ed WHERE clause from them, and selects those columns from Table. An empty
    ''' value matches NULL; any other value is compared as a quoted literal with single quotes
    ''' doubled.
    ''' </summary>
    Public Function Search_Query(ByVal CX As CX_SQL_Info, ByVal Table As String, ByVal Search As String) As QueryAnswer
        Search_Query = New QueryAnswer
        Dim sqlCriteria As String = " WHERE "
        Dim STR_SQL_Request As String = String.Empty

        'Load
        Try
            ' Malformed JSON, or an element that is not an object, throws here or in the property
            ' loop and returns SqlReadEntity before any query runs.
            Dim SearchTerm As JArray = JArray.Parse(Search)
            Dim allCI As List(Of JToken) = SearchTerm.Children().ToList()
            If allCI.Count > 0 Then
                For Each item As JToken In allCI

                    Dim colName As String = String.Empty
                    Dim colValue As String = String.Empty
                    ' Properties other than name and value are ignored. A missing name leaves
                    ' colName empty, and that empty name is still added to the SQL.
                    For Each exchange As JProperty In item

                        Dim valueExchange = exchange.CreateReader()

                        If exchange.Name.ToString = "name" Then
                            colName = CStr(exchange.Value)
                        ElseIf exchange.Name.ToString = "value" Then
                            colValue = CStr(exchange.Value)
                        End If
                    Next

                    STR_SQL_Request &= StringResourceCache.GetString(-1393083036) & colName & ","

                    If colValue = String.Empty Then
                        ' Example: [{"name":"City","value":"O'Brien"},{"name":"Zip","value":""}]
                        ' gives criteria " WHERE (City='O''Brien') and (Zip IS NULL) and ".
                        sqlCriteria &= "(" & colName & " IS NULL) and "
                    Else
                        sqlCriteria &= "(" & colName & "='" & Replace(colValue, "'", "''") & "') and "
                    End If
                Next
            End If
        Catch ex As Exception
            Search_Query.JsonContent = "[]"
            Search_Query.ErrorCode = "SqlReadEntity"
            Search_Query.ErrorMessage = "Error[" & Search_Query.ErrorCode & "] > " & ex.Message
            Exit Function
        End Try

        Try
            ' Appending 1=1 closes the trailing "and", keeping the WHERE valid. With no terms the
            ' text is exactly " WHERE 1=1", which is the suffix handed to RemoveSuffix.
            sqlCriteria = DataHelpers.RemoveSuffix(sqlCriteria & "1=1", " WHERE 1=1")
            ' The trailing comma left by the column loop is handed to RemoveSuffix.
            STR_SQL_Request = DataHelpers.RemoveSuffix(STR_SQL_Request, ",")

            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)

                Dim s_Adapter As New SqlClient.SqlDataAdapter
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                s_Adapter = New SqlClient.SqlDataAdapter

                ' Table and the column names go in without brackets, as in getFullCSV, so they
                ' must already be valid SQL references.
                Dim STR_SQL_Array_Request As String = "SELECT " & STR_SQL_Request & " FROM " & Table & " " & sqlCriteria
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(STR_SQL_Array_Request)

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                ' Rows are serialized before the table and adapter are disposed, as in the other
                ' select methods.
                Search_Query.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            Search_Query.JsonContent = "[]"
            Search_Query.ErrorCode = "SqlReadEntity"
            Search_Query.ErrorMessage = "Error[" & Search_Query.ErrorCode & "] > " & ex.Message
        End Try
        Return Search_Query
    End Function

    ''' <summary>
    ''' Refuses to run without a value in QUERY_DESCRI.PK_value, setting a StringResourceCache error
    ''' code and leaving JsonContent unset. Otherwise it runs QUERY_DESCRI.Request as given.
    ''' PK_value is only checked and is not placed in the query, so Request must already pick out
    ''' the record.
    ''' </summary>
    Public Function Select_A_Record(ByVal CX As CX_SQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        Select_A_Record = New QueryAnswer

        Try
            ' In VB a Nothing PK_value also compares equal to String.Empty, so it takes this
            ' branch.
            If QUERY_DESCRI.PK_value = String.Empty Then
                Select_A_Record.ErrorMessage = "No Primary Key (SELECT_A_RECORD)"
                Select_A_Record.ErrorCode = StringResourceCache.GetString(-1393095172)
            Else
                Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                    Dim s_Adapter As New SqlClient.SqlDataAdapter
                    Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                    Dim s_DataTable As New DataTable
                    STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)

                    Connection.Open()
                    s_Adapter.SelectCommand = STR_Script_Command

                    s_Adapter.Fill(s_DataTable)

                    ' Request is not forced to return one row, so the JSON holds whatever rows the
                    ' query produced.
                    Select_A_Record.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                    s_DataTable.Dispose()
                    s_Adapter.Dispose()
                End Using

            End If
        Catch ex As Exception
            ' Failure here leaves JsonContent empty rather than "[]".
            Select_A_Record.JsonContent = String.Empty
            Select_A_Record.ErrorCode = StringResourceCache.GetString(-1393095285)
            Select_A_Record.ErrorMessage = "Error[" & Select_A_Record.ErrorCode & "] > " & ex.Message
        End Try
        Return Select_A_Record
    End Function

    ''' <summary>
    ''' Upserts using two caller-built statements. With no PK_value it runs InsertRequest and
    ''' returns the new identity; with a PK_value it runs Request and, when that reports 0 or -1
    ''' rows, falls back to InsertRequest. JsonContent carries the new ID only on the first path.
    ''' </summary>
    Public Function Update_A_Record(ByVal CX As CX_SQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        Update_A_Record = New QueryAnswer

        ' One connection object serves every statement in the chosen branch, opened and closed
        ' around each one; Finally disposes it.
        Dim CN As New SqlClient.SqlConnection()
        CN.ConnectionString = CX.ConnectionString

        Dim txRecordCount As Integer = 0
        If QUERY_DESCRI.PK_value = String.Empty Then
            'No Primary Key (Creation - INSERT INTO)
            Update_A_Record.ErrorMessage = "Insert A record if not exist"
            Try
                Using c As New SqlClient.SqlCommand(DataHelpers.CollapseWhitespace(QUERY_DESCRI.InsertRequest))
                    c.Connection = CN
                    CN.Open()
                    txRecordCount = c.ExecuteNonQuery()
                    If txRecordCount > 0 Then
                        ' @@IDENTITY is read on the same open connection because it holds the last
                        ' identity value generated in this session.
                        c.CommandText = "SELECT @@IDENTITY;"
                        ' Convert.ToString turns the scalar into text; DBNull, returned when no
                        ' identity was generated, becomes an empty string.
                        Dim ID As String = Convert.ToString(c.ExecuteScalar)
                        Update_A_Record.JsonContent = ID
                        Update_A_Record.ErrorCode = "IResult"
                        Update_A_Record.ErrorMessage += StringResourceCache.GetString(-1393086693)
                    End If

                    CN.Close()
                End Using
            Catch ex As Exception
                Update_A_Record.JsonContent = String.Empty
                Update_A_Record.ErrorCode = "CNUpdate1"
                Update_A_Record.ErrorMessage += "Internal Error 'Create Record'" & ex.Message
            Finally
                CN.Dispose()
            End Try

        Else

            Try
                Using c As New SqlClient.SqlCommand(DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request))
                    c.Connection = CN
                    CN.Open()
                    txRecordCount = c.ExecuteNonQuery()
                    CN.Close()
                End Using
                ' Or evaluates both sides. ExecuteNonQuery returns -1 when the statement reports
                ' no row count, for example under SET NOCOUNT ON, so that case is treated like
                ' zero rows and also triggers the insert.
                If txRecordCount = 0 Or txRecordCount = -1 Then
                    'No result et ID have field datas to be inserted (Creation - INSERT INTO)
                    Try
                        ' The code and message are set before the insert and stay even when the
                        ' fallback insert succeeds; success only appends to the message.
                        Update_A_Record.ErrorCode = StringResourceCache.GetString(-1393095172)
                        Update_A_Record.ErrorMessage = "Query does not produce any records[0]"
                        Using c As New SqlClient.SqlCommand(DataHelpers.CollapseWhitespace(QUERY_DESCRI.InsertRequest))
                            c.Connection = CN
                            CN.Open()
                            txRecordCount = c.ExecuteNonQuery()
                            CN.Close()
                        End Using

                        ' A zero count from the insert leaves only the "no records" note.
                        If txRecordCount > 0 Then
                            Update_A_Record.ErrorMessage += StringResourceCache.GetString(-1393086693)
                        End If

                    Catch ex4 As Exception
                        ' An insert failure is appended to ErrorMessage; ErrorCode keeps the value
                        ' set just above.
                        Update_A_Record.ErrorMessage += "Internal Error 'Create Record'" & ex4.Message
                    End Try

                End If
            Catch ex As Exception
                ' A failure of the first statement lands here. JsonContent becomes empty and this
                ' message replaces any earlier text.
                Update_A_Record.JsonContent = String.Empty
                Update_A_Record.ErrorCode = StringResourceCache.GetString(-1393095285)
                Update_A_Record.ErrorMessage = "Error[" & Update_A_Record.ErrorCode & "] > " & ex.Message
            Finally
                CN.Dispose()
            End Try

        End If

    End Function

    ''' <summary>
    ''' Runs QUERY_DESCRI.Request without the primary-key check of Select_A_Record and returns the
    ''' rows via TableToJsonLimited. Errors give SqlReadListEntity with an empty JsonContent.
    ''' </summary>
    Public Function Select_List_Records(ByVal CX As CX_SQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        Select_List_Records = New QueryAnswer

        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                Dim s_Adapter As New SqlClient.SqlDataAdapter
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                Select_List_Records.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            Select_List_Records.JsonContent = String.Empty
            Select_List_Records.ErrorCode = "SqlReadListEntity"
            Select_List_Records.ErrorMessage = "Error[" & Select_List_Records.ErrorCode & "] > " & ex.Message
        End Try
        Return Select_List_Records
    End Function

    ''' <summary>
    ''' Same flow and error code as Select_List_Records; the two share no code, so changing one does
    ''' not change the other.
    ''' </summary>
    Public Function Select_Datagrid_Records(ByVal CX As CX_SQL_Info, ByVal QUERY_DESCRI As CX_REQUEST) As QueryAnswer
        Select_Datagrid_Records = New QueryAnswer

        Try
            Using Connection As New SqlClient.SqlConnection(CX.ConnectionString)
                Dim STR_Script_Command As SqlClient.SqlCommand = Connection.CreateCommand
                Dim s_DataTable As New DataTable
                Dim s_Adapter As New SqlClient.SqlDataAdapter
                STR_Script_Command.CommandText = DataHelpers.CollapseWhitespace(QUERY_DESCRI.Request)

                Connection.Open()
                s_Adapter.SelectCommand = STR_Script_Command

                s_Adapter.Fill(s_DataTable)

                Select_Datagrid_Records.JsonContent = DataHelpers.TableToJsonLimited(s_DataTable)
                s_DataTable.Dispose()
                s_Adapter.Dispose()
            End Using

        Catch ex As Exception
            Select_Datagrid_Records.JsonContent = String.Empty
            Select_Datagrid_Records.ErrorCode = "SqlReadListEntity"
            Select_Datagrid_Records.ErrorMessage = "Error[" & Select_Datagrid_Records.ErrorCode & "] > " & ex.Message
        End Try
        Return Select_Datagrid_Records
    End Function

End Class
