' Serializable data holders for describing database work: column-name/value pairs, column schema
' details, a request record bundling connection, query, table, key and clause strings with a list
' of column/value pairs, and a mapping from a data column to a file column and position. Each
' class has an empty constructor plus one that fills every field. In CX_REQUEST, Add_Column and
' the DB_Columns property share one untyped list, which the property exposes as a typed array.
Imports System.Web
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization


<Serializable()>
Public Class COLUMN_CLAUSE
    Public col As String = String.Empty
    Public value As String = String.Empty
    Public Sub New()
    End Sub
    Public Sub New(ByVal Me_col As String, ByVal Me_value As String)
        [col] = Me_col
        [value] = Me_value
    End Sub
End Class

<Serializable()>
Public Class COLUMN_DESCRI
    Public ColumnName As String = String.Empty
    Public ColumnValue As String = String.Empty

    Public Sub New()
    End Sub
    Public Sub New(ByVal Me_ColumnName As String, ByVal Me_ColumnValue As String)
        ColumnName = Me_ColumnName
        ColumnValue = Me_ColumnValue
    End Sub
End Class

<Serializable()>
Public Class ColumnDescription
    Public ColumnName As String = String.Empty
    Public DataType As String = String.Empty
    Public IsNullable As String = String.Empty
    Public MaxLength As String = String.Empty
    Public DefaultValue As String = String.Empty

    Public Sub New()
    End Sub
    Public Sub New(ByVal Me_ColumnName As String, ByVal Me_DataType As String, ByVal Me_IsNullable As String, ByVal Me_MaxLength As String, ByVal Me_DefaultValue As String)
        ColumnName = Me_ColumnName
        DataType = Me_DataType
        IsNullable = Me_IsNullable
        MaxLength = Me_MaxLength
        DefaultValue = Me_DefaultValue
    End Sub
End Class

<Serializable()>
Public Class CX_REQUEST
    Public CX As String = String.Empty
    Public QUERY As String = String.Empty
    Public Table As String = String.Empty
    Public Request As String = String.Empty
    Public InsertRequest As String = String.Empty
    Public PK As String = String.Empty
    Public CLAUSE As String = String.Empty
    Public PK_value As String = String.Empty
    ''' <summary>
    ''' Backing list for DB_Columns; Add_Column appends to it in place, while the property setter
    ''' swaps in a new list.
    ''' </summary>
    Public _DB_Columns As ArrayList = New ArrayList()
    Public Sub New()
    End Sub
    Public Sub New(ByVal Me_CX As String, ByVal Me_QUERY As String, ByVal Me_Request As String, ByVal Me_InsertRequest As String, ByVal Me_Table As String, ByVal Me_PK As String, ByVal Me_CLAUSE As String, ByVal Me_PK_value As String, ByVal Me_DB_Columns As COLUMN_DESCRI())
        CX = Me_CX
        QUERY = Me_QUERY
        Request = Me_Request
        InsertRequest = Me_InsertRequest
        Table = Me_Table
        PK = Me_PK
        CLAUSE = Me_CLAUSE
        PK_value = Me_PK_value
        ' Goes through the property setter, so the passed array is copied into a new list; passing
        ' Nothing throws when the setter loops over it.
        DB_Columns = Me_DB_Columns
    End Sub

    ''' <summary>
    ''' Accepts any object, but the DB_Columns getter casts every element to COLUMN_DESCRI, so
    ''' adding anything else makes that getter throw InvalidCastException.
    ''' </summary>
    Public Sub Add_Column(ByVal column As Object)
        _DB_Columns.Add(column)
    End Sub

    Public Property DB_Columns() As COLUMN_DESCRI()
        Get
            ' Builds a new array on each read, so resizing or replacing entries in the returned
            ' array leaves the list unchanged, though the element objects are shared.
            Dim Me_DB_Columns As COLUMN_DESCRI() = CType(_DB_Columns.ToArray(GetType(COLUMN_DESCRI)), COLUMN_DESCRI())
            Return Me_DB_Columns
        End Get
        Set(ByVal Value As COLUMN_DESCRI())
            _DB_Columns = New ArrayList()
            Dim Element As COLUMN_DESCRI
            For Each Element In Value
                _DB_Columns.Add(Element)
            Next
        End Set
    End Property

End Class

<Serializable()>
Public Class MATCHING
    ''' <summary>
    ''' Unlike the other classes, these fields have no initializer and stay Nothing until assigned.
    ''' </summary>
    Public COLDATA As String
    Public COLFILE As String
    Public COLFILEPOS As String
    Public Sub New()
    End Sub
    Public Sub New(ByVal Me_COLDATA As String, ByVal Me_COLFILE As String, ByVal Me_COLFILEPOS As String)
        COLDATA = Me_COLDATA
        COLFILE = Me_COLFILE
        COLFILEPOS = Me_COLFILEPOS
    End Sub
End Class
