Imports System.Data
Imports System.Text
''' <summary>
'''  Contenitore dati generico
''' </summary>

''' <summary>
''' Risposta interrogazione DB, 
''' </summary>

<Serializable>
Public Class QueryAnswer

	''' <summary>
	''' Risultato interrogazione DB, formato Json
	''' </summary>>

	Public JsonContent As String


	''' <summary>
	''' Info generica, non corrisponde ad un errore, indifca avvenuta condizione utente
	''' </summary>>

	Public InfoMessage As String

	''' <summary>
	''' Codice (in predefinito <--- Numero HTTP di eccezione)
	''' </summary>>

	Public ErrorCode As String

	''' <summary>
	''' Dettaglio errore (messagio di eccezione)
	''' </summary>>

	Public ErrorMessage As String



	''' <summary>
	''' Fields start as empty strings rather than Nothing, except InfoMessage, which no constructor
	''' sets and which stays Nothing until assigned.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.JsonContent = String.Empty
		Me.ErrorCode = String.Empty
		Me.ErrorMessage = String.Empty
	End Sub

	Public Sub New(Me_JsonContent As String, Me_ErrorCode As String, Me_ErrorMessage As String)
		MyBase.New()
		Me.JsonContent = Me_JsonContent
		Me.ErrorCode = Me_ErrorCode
		Me.ErrorMessage = Me_ErrorMessage
	End Sub

End Class

''' <summary>
'''  Descrizione Tabella DB
''' </summary>
<Serializable>
Public Class TableDescription

    Public TABLE_NAME As String
    Public TABLE_DESCRIPTION As String
    Public Sub New()
        MyBase.New()
        Me.TABLE_NAME = String.Empty
        Me.TABLE_DESCRIPTION = String.Empty
    End Sub
    Public Sub New(Me_TABLE_NAME As String, Me_TABLE_DESCRIPTION As String)
        MyBase.New()
        Me.TABLE_NAME = Me_TABLE_NAME
        Me.TABLE_DESCRIPTION = Me_TABLE_DESCRIPTION
    End Sub
End Class

''' <summary>
'''  Definizione colonna 
''' </summary>
<Serializable>
Public Class eCOLUMN
	''' <summary>
	''' Every column attribute, size and nullability included, is held as text and must be parsed by
	''' the caller.
	''' </summary>
	Public ColumnAction As String
	Public ColumnName As String
	Public ColumnType As String
	Public ColumnSize As String
	Public ColumnNullable As String
	Public ColumnDefault As String
	Public Sub New()
		MyBase.New()
		Me.ColumnAction = String.Empty
		Me.ColumnName = String.Empty
		' ColumnType and ColumnNullable are the only fields given non-empty defaults, read from
		' the string resource cache; every other field starts as an empty string.
		Me.ColumnType = StringResourceCache.GetString(-1393090005)
		Me.ColumnSize = String.Empty
		Me.ColumnNullable = StringResourceCache.GetString(-1393095390)
		Me.ColumnDefault = String.Empty
	End Sub

	''' <summary>
	''' Values are stored as passed, without checks, so a Nothing argument stays Nothing, unlike the
	''' empty strings of the parameterless constructor.
	''' </summary>
	Public Sub New(Me_ColumnAction As String, Me_ColumnName As String, Me_ColumnType As String, Me_ColumnSize As String, Me_ColumnNullable As String, Me_ColumnDefault As String)
		MyBase.New()
		Me.ColumnAction = Me_ColumnAction
		Me.ColumnName = Me_ColumnName
		Me.ColumnType = Me_ColumnType
		Me.ColumnSize = Me_ColumnSize
		Me.ColumnNullable = Me_ColumnNullable
		Me.ColumnDefault = Me_ColumnDefault
	End Sub
End Class
