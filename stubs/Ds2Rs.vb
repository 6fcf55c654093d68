' Stand-in for the Ds2Rs converter library, which no registry serves: it turns a DataTable into an
' ADO Recordset (see ADODB.vb) for COM callers.
Namespace Ds2Rs

    Public Class Ds2Rs
        ' A field per column with the column's name, a record per row with its values, positioned on the first record.
        Public Shared Function DataTableToRecordSet(ByVal dt As DataTable) As ADODB.Recordset
            Dim rs As New ADODB.Recordset
            For Each column As DataColumn In dt.Columns
                rs.Fields.Append(column.ColumnName)
            Next
            rs.Open()
            For Each row As DataRow In dt.Rows
                rs.AddNew()
                For i = 0 To dt.Columns.Count - 1
                    rs.Fields(i).Value = row(i)
                Next
                rs.Update()
            Next
            rs.MoveFirst()
            DataTableToRecordSet = rs
        End Function
    End Class

End Namespace
