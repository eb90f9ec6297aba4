' Stand-in for the package ExcelDataReader.DataSet, which NuGet does not serve here: its AsDataSet()
' alone, one DataTable per sheet named by the sheet, every row in order, empty cells DBNull.
Module ExcelDataReaderDataSet
    <Runtime.CompilerServices.Extension>
    Public Function AsDataSet(ByVal reader As IExcelDataReader) As DataSet
        Dim ds As New DataSet
        Do
            Dim dt As DataTable = ds.Tables.Add(reader.Name)
            For i As Integer = 0 To reader.FieldCount - 1
                dt.Columns.Add("Column" & i, GetType(Object))
            Next
            Do While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                dt.Rows.Add(values)
            Loop
        Loop While reader.NextResult()
        Return ds
    End Function
End Module
