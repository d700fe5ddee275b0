''' <summary>Grouping of DataTable rows for the certificate and mailing lists.</summary>
Public Class DataSetHelper
    ''' <summary>
    ''' Returns a new table named tableName with the columns of fieldList (comma-separated) and one row
    ''' for each distinct value of the groupBy columns: the first such row of source, in source order.
    ''' A non-empty filter selects the source rows first (DataTable.Select syntax).
    ''' </summary>
    Public Function SelectGroupByInto(ByVal tableName As String, ByVal sourceTable As DataTable, ByVal fieldList As String, ByVal rowFilter As String, ByVal groupBy As String) As DataTable
        Dim fields = fieldList.Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToArray()
        Dim keys = groupBy.Split(","c).Select(Function(f) f.Trim()).Where(Function(f) f <> "").ToArray()
        Dim result As New DataTable(tableName)
        For Each f In fields
            result.Columns.Add(f, sourceTable.Columns(f).DataType)
        Next
        Dim seen As New HashSet(Of String)
        For Each row In sourceTable.Select(rowFilter)
            If seen.Add(String.Join(ChrW(0), keys.Select(Function(k) row(k).ToString()))) Then
                result.Rows.Add(fields.Select(Function(f) row(f)).ToArray())
            End If
        Next
        Return result
    End Function
End Class
