''' <summary>
''' Constantes du service setup : noms des plug-ins, codes d'erreur et leurs messages, clés de web.config.
''' </summary>
Public NotInheritable Class Ctes

    Public Const PLUGIN_CX_SQL As String = "SQL_Server"
    Public Const PLUGIN_CX_MYSQL As String = "MYSQL_MARIA"
    Public Const PLUGIN_CX_NIXXIS As String = "NIXXIS"
    Public Const PLUGIN_CX_ICR As String = "ICR"
    Public Const PLUGIN_CX_COLLAB As String = "COLLAB"

    Public Const MISSING_PARAMETER As String = "MISSING_PARAMETER"
    Public Const MISSING_PARAMETER_MSG As String = "Missing parameter"
    Public Const INVALID_SESSION_PARAMETER As String = "INVALID_SESSION_PARAMETER"
    Public Const INVALID_SESSION_PARAMETER_MSG As String = "Invalid session parameter"
    Public Const MISSING_EXT_PARAMETER As String = "MISSING_EXT_PARAMETER"
    Public Const MISSING_EXT_PARAMETER_MSG As String = "Missing neccessary information on Rest API"
    Public Const NOT_IMPLEMENTED As String = "NOT_IMPLEMENTED"
    Public Const NOT_IMPLEMENTED_MSG As String = "Not implemented"
    Public Const NOT_AVAILABLE As String = "NOT_AVAILABLE"
    Public Const PLUGIN_NOT_SUPPORTED As String = "PLUGIN_NOT_SUPPORTED"

    ''' <summary>Réponse d'une requête réussie qui ne rend aucune donnée.</summary>
    Public Const NO_JSON_CONTENT As String = "{}"

    ''' <summary>Clés appSettings de web.config.</summary>
    Public Const KEY_BUILD_DATE As String = "BuildDate"
    Public Const KEY_BACK_DB As String = "BackDB"

    Public Enum SessionEnum
        Runtime_Version
    End Enum

End Class
