Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Xunit

' The library keeps its workbook in one module-level field, so the tests take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reading: opening .xls and .xlsx workbooks that NPOI writes here, and GetSheet's rules.
''' </summary>
Public Class ExcelFileTests

    ''' <summary>
    ''' The temp-folder path is a new GUID in "N" form (32 hex digits, no hyphens) plus the caller's
    ''' extension, so separate calls get distinct names. WritingTests uses it too.
    ''' </summary>
    Friend Shared Function TempName(ext As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>Writes the rows to a new sheet: Double as a number, "=..." as a formula, else text.</summary>
    Private Shared Sub FillSheet(wb As IWorkbook, name As String, ParamArray rows()() As Object)
        ' The row index r is the position in the ParamArray, so the first array becomes sheet row
        ' 0. Only Double values become numeric cells; an Integer or other type goes through
        ' ToString and is written as text.
        Dim sht As ISheet = wb.CreateSheet(name)
        For r As Integer = 0 To rows.Length - 1
            Dim row As IRow = sht.CreateRow(r)
            For c As Integer = 0 To rows(r).Length - 1
                Dim v As Object = rows(r)(c)
                If TypeOf v Is Double Then
                    row.CreateCell(c).SetCellValue(CDbl(v))
                ElseIf v.ToString().StartsWith("=") Then
                    ' SetCellFormula takes the expression without its leading "=", so "=B2*2" is
                    ' stored as B2*2.
                    row.CreateCell(c).SetCellFormula(v.ToString().Substring(1))
                Else
                    row.CreateCell(c).SetCellValue(v.ToString())
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites any file of that name. The Using block closes the stream before
    ''' the path is returned, so the library can open the file straight away. The extension,
    ''' including its case, is whatever the caller passes.
    ''' </summary>
    Private Shared Function SaveBook(wb As IWorkbook, ext As String) As String
        Dim fileName As String = TempName(ext)
        Using fs As New FileStream(fileName, FileMode.Create)
            wb.Write(fs)
        End Using
        Return fileName
    End Function

    ''' <summary>
    ''' The first array is the header row and the next three are data rows. Each total is a formula
    ''' doubling column B of its own sheet row: sheet row 2 holds "=B2*2", and with a length of 10.0
    ''' it evaluates to 20.
    ''' </summary>
    Private Shared ReadOnly Poles()() As Object = {
        New Object() {"code", "length", "total"},
        New Object() {"P1", 10.0, "=B2*2"},
        New Object() {"P2", 12.5, "=B3*2"},
        New Object() {"P3", 9.0, "=B4*2"}}

    <Fact>
    Public Sub OpensXlsAndXlsxInAnyCaseAndListsSheets()
        ' One HSSF workbook (.xls) with two sheets and one XSSF workbook (.xlsx) with one sheet
        ' are saved under ".XLS" and ".Xlsx". The test expects SheetNames in workbook order
        ' whatever the case of the extension.
        Dim xls As New HSSFWorkbook()
        FillSheet(xls, "First", Poles)
        FillSheet(xls, "Second", Poles)
        Dim xlsx As New XSSFWorkbook()
        FillSheet(xlsx, "Only", Poles)

        Assert.Equal(New String() {"First", "Second"}, New ExcelWrapper.ExcelFile(SaveBook(xls, ".XLS")).SheetNames.ToArray())
        Assert.Equal(New String() {"Only"}, New ExcelWrapper.ExcelFile(SaveBook(xlsx, ".Xlsx")).SheetNames.ToArray())
    End Sub

    <Fact>
    Public Sub ReadsSheetsByPositionAndName()
        Dim wb As New XSSFWorkbook()
        FillSheet(wb, "First", New Object() {"code"}, New Object() {"A"})
        FillSheet(wb, "Second", Poles)
        Dim xf As New ExcelWrapper.ExcelFile(SaveBook(wb, ".xlsx"))

        ' Row 0 of the table is the first data row, because the header row supplies the column
        ' names; sheet "First" holds only "code" and "A".
        Assert.Equal("A", xf.GetFirstSheet().Rows(0)("code"))
        Dim byIndex As DataTable = xf.GetSheet(1)
        Dim byName As DataTable = xf.GetSheet("Second")
        ' The lookup by index 1 and the lookup by name "Second" must give identical tables.
        For Each dt As DataTable In {byIndex, byName}
            Assert.Equal(New String() {"code", "length", "total"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            Assert.Equal(3, dt.Rows.Count)
            Assert.Equal("P2", dt.Rows(1)("code"))
            ' Without dicTypes every column is text.
            Assert.Equal("12.5", dt.Rows(1)("length"))
        Next

        ' A wrapper for a new workbook reads the sheets added to it by position too.
        Dim fresh As New ExcelWrapper.ExcelFile(TempName(".xlsx"), True)
        Dim sheet As New ExcelWrapper.WBSheet("New")
        fresh.AddSheet(sheet)
        sheet.AddRow(0, New Object() {"code"}, True, ExcelWrapper.ExcelCell.ExcelAlignment.Left)
        sheet.AddRow(1, New Object() {"P9"}, False, ExcelWrapper.ExcelCell.ExcelAlignment.Left)
        ' Nothing has been saved here, so the test expects GetFirstSheet to read rows added in
        ' memory through WBSheet, with sheet row 0 giving the column name.
        Assert.Equal("P9", fresh.GetFirstSheet().Rows(0)("code"))
    End Sub

    <Fact>
    Public Sub BlankHeaderCellKeepsTheColumnsToItsRight()
        Dim wb As New XSSFWorkbook()
        FillSheet(wb, "Poles", Poles)
        Dim header As IRow = wb.GetSheetAt(0).GetRow(0)
        ' Removing cell 1 leaves a gap in the header between "code" and "total".
        header.RemoveCell(header.GetCell(1))
        Dim dt As DataTable = New ExcelWrapper.ExcelFile(SaveBook(wb, ".xlsx")).GetFirstSheet()

        Assert.Equal(3, dt.Columns.Count)
        Assert.Equal("12.5", dt.Rows(1)(1))
        ' "25" is the formula result 12.5 * 2, read as text because no dicTypes is given.
        Assert.Equal("25", dt.Rows(1)("total"))
    End Sub

    <Theory>
    <InlineData(".xls")>
    <InlineData(".xlsx")>
    Public Sub FormulaCellsReadAsTheirEvaluatedValue(ext As String)
        ' CType gives both branches of the If the common type IWorkbook.
        Dim wb As IWorkbook = If(ext = ".xls", CType(New HSSFWorkbook(), IWorkbook), New XSSFWorkbook())
        FillSheet(wb, "Poles", Poles)
        ' The doubled quotes make the formula ="P"&"1", a text result, and =1>0 gives a boolean
        ' result.
        FillSheet(wb, "Checks", New Object() {"label", "check"}, New Object() {"=""P""&""1""", "=1>0"})
        Dim xf As New ExcelWrapper.ExcelFile(SaveBook(wb, ext))
        ' The key is a Short column index: 2 is the "total" column, read as Double.
        Dim dt As DataTable = xf.GetFirstSheet(New Dictionary(Of Short, Type) From {{2, GetType(Double)}})

        ' The values 20, 25 and 18 are the lengths 10, 12.5 and 9, each doubled by its formula.
        Assert.Equal(New Object() {20.0, 25.0, 18.0}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("total")).ToArray())
        ' Columns not in dicTypes take their type from the first data row.
        Assert.Equal(GetType(Double), dt.Columns("length").DataType)
        ' Text and boolean results keep their value.
        Assert.Equal(New Object() {"P1", "True"}, xf.GetSheet("Checks").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ColumnFallsBackToStringAndRestartsWhenAValueDoesNotFit()
        Dim wb As New XSSFWorkbook()
        ' The "length" column holds a number, then the text "n/a", then another number.
        FillSheet(wb, "Poles", New Object() {"code", "length"}, New Object() {"P1", 10.0}, New Object() {"P2", "n/a"}, New Object() {"P3", 9.0})
        Dim types As New Dictionary(Of Short, Type) From {{1, GetType(Double)}}
        Dim dt As DataTable = New ExcelWrapper.ExcelFile(SaveBook(wb, ".xlsx")).GetFirstSheet(types)

        ' After "n/a" the whole column is expected to be String, with earlier numbers re-read as
        ' "10" and "9" rather than Double values.
        Assert.Equal(GetType(String), dt.Columns("length").DataType)
        Assert.Equal(New Object() {"10", "n/a", "9"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("length")).ToArray())
        ' The caller's dictionary is left as it was given.
        Assert.Equal(GetType(Double), types(1))
    End Sub

    <Fact>
    Public Sub FirstRowIsHeadersOffAndMaxrows()
        Dim wb As New XSSFWorkbook()
        FillSheet(wb, "Poles", Poles)
        Dim xf As New ExcelWrapper.ExcelFile(SaveBook(wb, ".xlsx"))

        ' With headers off, the header row counts as data and columns are named by position,
        ' starting with "Column0".
        xf.FirstRowIsHeaders = False
        Dim dt As DataTable = xf.GetFirstSheet()
        Assert.Equal("Column0", dt.Columns(0).ColumnName)
        Assert.Equal(New Object() {"code", "P1", "P2", "P3"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray())

        ' Maxrows bounds the sheet row index, the header row included.
        xf.FirstRowIsHeaders = True
        ' With 3, sheet rows 0 to 2 are read: the header row plus P1 and P2, giving 2 data rows.
        xf.Maxrows = 3
        Assert.Equal(2, xf.GetFirstSheet().Rows.Count)
    End Sub

End Class
