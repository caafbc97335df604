Imports System.Web
Imports System.Security.Cryptography
Imports System
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports log4net
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Linq
Imports Newtonsoft.Json

Friend Module DataHelpers

    Public Function CollapseWhitespace(ByVal Cadena As String) As String
        ' Each run of whitespace (spaces, tabs, line breaks) becomes one space.
        Return Regex.Replace(Cadena, "\s+", " ")
    End Function

    ''' <summary>
    ''' poner vacio para casos en que falle el isdbnull
    ''' </summary>
    Public Function TrimOrEmpty(ByVal Campo As Object) As String
        If IsDBNull(Campo) Then
            Return String.Empty
        Else
            Return Trim(CStr(Campo))
        End If
    End Function

    Public Function DoubleQuotes(ByVal Texto As String) As String
        Dim Pos As Integer = InStr(Texto, """")

        Do While Pos > 0
            ' Mid up to Pos keeps the quote and Mid from Pos repeats it, so each quote is doubled:
            ' a"b becomes a""b.
            Texto = Mid(Texto, 1, Pos) & Mid(Texto, Pos)
            ' Searching from Pos + 2 steps past both quotes, so the inserted one is never found
            ' again and the loop ends.
            Pos = InStr(Pos + 2, Texto, """")
        Loop
        Return Texto
    End Function


    ''' <summary>
    ''' Genera un GUID y lo retorna como string
    ''' </summary>
    ''' <returns>GUID to String</returns>
    Public Function NewGuid() As String
        Return Guid.NewGuid().ToString
    End Function

    ''' <summary>
    ''' Pasar a cData json un DataTable
    ''' </summary>
    ''' <param name="dt">DataTable</param>
    ''' <returns>Json</returns>
    Public Function TableToJsonLimited(ByVal dt As DataTable) As String

        Dim js As New JavaScriptSerializer()
        ' Large tables would otherwise exceed the serializer's default length limit.
        js.MaxJsonLength = Int32.MaxValue

        If dt.Rows.Count > 3000 Then
            Try
                For i As Long = 3000 To dt.Rows.Count - 1
                    ' Each removal shifts the next row into index 3000; Rows.Count is read once,
                    ' so 3500 rows means 500 removals, leaving 3000. This changes the caller's
                    ' table.
                    dt.Rows.RemoveAt(3000)
                Next
            Catch ex As Exception

            End Try
        End If

        ' Each row becomes an object keyed by column name.
        Dim linqToJson = js.Serialize(From row As DataRow In dt.Rows Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(column) column.ColumnName, Function(column) row(column)))


        Return linqToJson
    End Function

    ''' <summary>
    ''' Pasar a json un datatable
    ''' </summary>
    ''' <param name="dt">DataTable</param>
    ''' <returns>Json</returns>
    Public Function TableToJson(ByVal dt As DataTable) As String
        Dim js As New JavaScriptSerializer()
        js.MaxJsonLength = Int32.MaxValue

        Dim linqToJson = js.Serialize(From row As DataRow In dt.Rows Select dt.Columns.Cast(Of DataColumn)().ToDictionary(Function(column) column.ColumnName, Function(column) row(column)))


        Return linqToJson
    End Function

    ''' <summary>
    ''' Probar conexión a base de datos
    ''' </summary>
    ''' <param name="strConn">Cadena de conexión</param>
    ''' <returns>Si existe error, texto del error. Si no existe exito, vacio</returns>
    ''' <remarks>Probar conexión</remarks>
    Public Function TestConnection(ByVal strConn As String) As String
        Dim cnn As New SqlConnection

        ' timeout=10 forms its own key, capping Open at 10 seconds.
        cnn.ConnectionString = strConn.TrimEnd(";"c) + ";timeout=10"

        Try
            cnn.Open()
        Catch ex As Exception
            ' Same escaping as SanitizeText, so "a<b & c" becomes "a(M)b &#38; c".
            Return Replace(Replace(ex.Message, "&", "&#38;"), "<", "(M)")
        Finally
            cnn.Dispose()
        End Try

        ' An empty result means the connection opened.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Quitar caracteres inválidos para XML
    ''' </summary>
    ''' <param name="Cadena">Cadena a reemplazar</param>
    ''' <returns>Cadena reemplazada</returns>
    Public Function SanitizeText(ByVal Cadena As String) As String
        Dim Temp As String

        Temp = Replace(Cadena, "<", "(M)")
        Temp = Replace(Temp, ">", "(M)")
        Temp = Replace(Temp, "/", "(M)")
        Temp = Replace(Temp, "&", "&#38;")
        Temp = Replace(Temp, """", "")

        Return Temp
    End Function

    ''' <summary>
    ''' Remover un sufijo
    ''' </summary>
    ''' <param name="Cadena">Cadena original</param>
    ''' <param name="Sufijo">Sufijo a remover</param>
    ''' <returns>Cadena sin sufijo</returns>
    Public Function RemoveSuffix(ByVal Cadena As String, ByVal Sufijo As String) As String
        If Cadena.EndsWith(Sufijo) Then
            Return Cadena.Substring(0, Cadena.Length - Sufijo.Length)
        Else
            Return Cadena
        End If
    End Function

    ''' <summary>
    ''' Agregar @ a base de datos
    ''' </summary>
    ''' <param name="Bd">Nombre Base de datos</param>
    ''' <returns>retornar con @</returns>
    Public Function PrefixIfReserved(Bd As String) As String
        Dim dbs1 = "bravaria;econfig;nomina;dradezo;pet_tiendas;pet_tiendas_produccion;facturacionelectronica;campus;campus_quanotor;solmemex".Split(";"c)
        For i As Integer = 0 To dbs1.Count - 1
            ' Case-insensitive match; "Nomina" returns "@Nomina" with the caller's casing.
            If dbs1(i).ToUpper = Bd.ToUpper Then
                Return "@" + Bd
            End If
        Next

        Return Bd
    End Function
End Module
