''' <summary>
''' Writes a small table of poles to a new workbook named on the command line, then reads it back.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim poles As New DataTable
        poles.Columns.Add("code")
        poles.Columns.Add("description")
        poles.Columns.Add("defLength", GetType(Double))
        poles.Rows.Add("P1", "Wood pole", 10.5)
        poles.Rows.Add("P2", "Concrete pole", 12)

        Dim book As New ExcelWrapper.ExcelFile(args(0), True)
        Dim sheet As New ExcelWrapper.WBSheet("Poles")
        book.AddSheet(sheet)
        sheet.AddDataTable(poles)
        book.Save()

        For Each row As DataRow In New ExcelWrapper.ExcelFile(args(0)).GetFirstSheet().Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module
