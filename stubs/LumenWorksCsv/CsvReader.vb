' Stand-in for the LumenWorks CSV reader (package LumenWorksCsvReader, not served here), written from
' PluginSQL.InsertData's calls only. It parses the whole text at construction into a DataTable, which
' SqlBulkCopy.WriteToServer takes as it is.

''' <summary>What a record with fewer fields than the header gets in the missing ones.</summary>
Public Enum MissingFieldAction
    ReplaceByNull
End Enum

''' <summary>
''' The records of a delimited text: fields may be quoted with ", a quote inside doubled (""),
''' and a quoted field may hold the delimiter and line breaks. With hasHeaders the first record names
''' the columns, otherwise they are Column1, Column2, ...
''' </summary>
Public Class CsvReader
    Inherits DataTable

    ''' <summary>Missing fields are left DBNull (ReplaceByNull).</summary>
    Public Property MissingFieldAction As MissingFieldAction = MissingFieldAction.ReplaceByNull

    Public Sub New(ByVal reader As TextReader, ByVal hasHeaders As Boolean, ByVal delimiter As Char)
        Dim Records As List(Of List(Of String)) = Parse(reader.ReadToEnd(), delimiter)
        If Records.Count = 0 Then Return
        Dim Width As Integer = 0
        For Each Record In Records
            Width = Math.Max(Width, Record.Count)
        Next
        For i As Integer = 0 To Width - 1
            If hasHeaders AndAlso i < Records(0).Count Then
                Columns.Add(Records(0)(i).Trim())
            Else
                Columns.Add("Column" & (i + 1).ToString())
            End If
        Next
        For r As Integer = If(hasHeaders, 1, 0) To Records.Count - 1
            Dim Row As DataRow = NewRow()
            For i As Integer = 0 To Records(r).Count - 1
                Row(i) = Records(r)(i)
            Next
            Rows.Add(Row)
        Next
    End Sub

    Private Shared Function Parse(ByVal Text As String, ByVal delimiter As Char) As List(Of List(Of String))
        Dim Records As New List(Of List(Of String))
        Dim Record As New List(Of String)
        Dim Field As New StringBuilder()
        Dim Quoted As Boolean = False
        Dim i As Integer = 0
        While i < Text.Length
            Dim c As Char = Text(i)
            If Quoted Then
                If c = """"c AndAlso i + 1 < Text.Length AndAlso Text(i + 1) = """"c Then
                    Field.Append(c)
                    i += 1
                ElseIf c = """"c Then
                    Quoted = False
                Else
                    Field.Append(c)
                End If
            ElseIf c = """"c AndAlso Field.Length = 0 Then
                Quoted = True
            ElseIf c = delimiter Then
                Record.Add(Field.ToString())
                Field.Clear()
            ElseIf c = vbCr OrElse c = vbLf Then
                If c = vbCr AndAlso i + 1 < Text.Length AndAlso Text(i + 1) = vbLf Then i += 1
                Record.Add(Field.ToString())
                Field.Clear()
                If Record.Count > 1 OrElse Record(0) <> String.Empty Then Records.Add(Record)
                Record = New List(Of String)
            Else
                Field.Append(c)
            End If
            i += 1
        End While
        If Field.Length > 0 OrElse Record.Count > 0 Then
            Record.Add(Field.ToString())
            Records.Add(Record)
        End If
        Return Records
    End Function

End Class
