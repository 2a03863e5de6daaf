Imports System.Drawing
Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Xunit

''' <summary>
''' Writing: sheets, rows, cells, pictures and tables through the library, read back with NPOI
''' from the saved file.
''' </summary>
Public Class WritingTests

    ' A 1 x 1 PNG picture.
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String(
        "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==")

    Private Shared Function NewFileWithSheet(ByRef sheet As ExcelWrapper.WBSheet) As ExcelWrapper.ExcelFile
        Dim xf As New ExcelWrapper.ExcelFile(ExcelFileTests.TempName(".xlsx"), True)
        sheet = New ExcelWrapper.WBSheet("Poles")
        xf.AddSheet(sheet)
        Return xf
    End Function

    ''' <summary>
    ''' Saving and then reopening the file read-only with a fresh XSSFWorkbook means assertions see
    ''' only what reached disk. The index selects the sheet in the saved workbook.
    ''' </summary>
    Private Shared Function SavedSheet(xf As ExcelWrapper.ExcelFile, Optional index As Integer = 0) As XSSFSheet
        xf.Save()
        Using fs As New FileStream(xf.Filename, FileMode.Open, FileAccess.Read)
            Return CType(New XSSFWorkbook(fs).GetSheetAt(index), XSSFSheet)
        End Using
    End Function

    <Fact>
    Public Sub SaveWritesTheWorkbookToItsFile()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        sheet.AddRow(0, New Object() {"saved"}, False, ExcelWrapper.ExcelCell.ExcelAlignment.Left)

        Assert.Equal("saved", SavedSheet(xf).GetRow(0).GetCell(0).StringCellValue)
    End Sub

    <Fact>
    Public Sub NewOverwrittenWorkbookTakesACleanedSheetName()
        ' Both wrappers use the same file name with True. The reread lists only the second sheet,
        ' so the second workbook starts empty instead of adding to the saved one.
        Dim fileName As String = ExcelFileTests.TempName(".xlsx")
        Dim old As New ExcelWrapper.ExcelFile(fileName, True)
        old.AddSheet(New ExcelWrapper.WBSheet("Old"))
        old.Save()

        Dim xf As New ExcelWrapper.ExcelFile(fileName, True)
        ' Each of [ \ / * ? : ] and the apostrophe becomes an underscore. That is why Q3 is
        ' followed by five underscores, one for each of *?:]'.
        xf.AddSheet(New ExcelWrapper.WBSheet("[Q1\Q2/Q3*?:]'"))
        xf.Save()
        Assert.Equal(New String() {"_Q1_Q2_Q3_____"}, New ExcelWrapper.ExcelFile(fileName).SheetNames.ToArray())
    End Sub

    <Fact>
    Public Sub AddSheetReplacesASheetOfTheSameCleanedName()
        ' "Poles" stays at index 0, so the sheet that is kept sits at index 1.
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(Nothing)
        Dim first As New ExcelWrapper.WBSheet("Q1/Q2")
        xf.AddSheet(first)
        first.AddRow(0, New Object() {"first"}, False, ExcelWrapper.ExcelCell.ExcelAlignment.Left)
        ' "Q1/Q2" and "Q1:Q2" both become "Q1_Q2". The row written through the first sheet is
        ' expected to be gone, and the sheet count stays at 2.
        xf.AddSheet(New ExcelWrapper.WBSheet("Q1:Q2"))

        Dim sht As XSSFSheet = SavedSheet(xf, 1)
        Assert.Equal("Q1_Q2", sht.SheetName)
        Assert.Null(sht.GetRow(0))
        Assert.Equal(2, sht.Workbook.NumberOfSheets)
    End Sub

    <Fact>
    Public Sub AddDataTableWritesAStyledHeaderThenOneRowPerDataRow()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        Dim dt As New DataTable
        dt.Columns.Add("code")
        dt.Columns.Add("length", GetType(Double))
        dt.Rows.Add("P1", 10.5)
        ' A DBNull in a typed Double column checks that blank values leave no cell.
        dt.Rows.Add("P2", DBNull.Value)
        sheet.AddDataTable(dt)

        Dim sht As XSSFSheet = SavedSheet(xf)
        Dim header As ICell = sht.GetRow(0).GetCell(1)
        Assert.Equal("length", header.StringCellValue)
        Assert.True(header.CellStyle.GetFont(sht.Workbook).IsBold)
        Assert.Equal(HorizontalAlignment.Center, header.CellStyle.Alignment)
        ' 0, 128, 0 is Color.Green, WBSheet's default HeaderBackColour.
        Assert.Equal(New Byte() {0, 128, 0}, CType(header.CellStyle, XSSFCellStyle).FillForegroundXSSFColor.RGB)
        Assert.Equal("P1", sht.GetRow(1).GetCell(0).StringCellValue)
        Assert.Equal(10.5, sht.GetRow(1).GetCell(1).NumericCellValue)
        Assert.Null(sht.GetRow(2).GetCell(1))
        ' Two DataRows fill sheet rows 1 and 2 below the header, so row 3 is never created.
        Assert.Null(sht.GetRow(3))
    End Sub

    <Fact>
    Public Sub AddRowWritesValuesWithTheAlignment()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)

        ' The DBNull at index 2 gets no cell, yet True stays at column 3. The string, Double and
        ' Boolean values become text, numeric and boolean cells.
        Assert.True(sheet.AddRow(4, New Object() {"P1", 3.5, DBNull.Value, True}, False, ExcelWrapper.ExcelCell.ExcelAlignment.Right))
        Dim row As IRow = SavedSheet(xf).GetRow(4)
        Assert.Equal("P1", row.GetCell(0).StringCellValue)
        Assert.Equal(3.5, row.GetCell(1).NumericCellValue)
        Assert.Null(row.GetCell(2))
        Assert.True(row.GetCell(3).BooleanCellValue)
        Assert.Equal(HorizontalAlignment.Right, row.GetCell(0).CellStyle.Alignment)
        Assert.False(row.GetCell(0).CellStyle.GetFont(row.Sheet.Workbook).IsBold)
    End Sub

    <Fact>
    Public Sub StyledCellsAndDeleteCell()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        Dim aRow As New ExcelWrapper.ExcelRow(2)
        ' AddRow must give the row its NPOI row before AddTextCell can create cells on it.
        sheet.AddRow(aRow)
        ' The merge starts at the row's number 2 (ExcelCell.RowNumber is left unset) and column 1.
        ' MergedRange (3,2) spans columns 1 to 3 and rows 2 to 3, which is B3:D4.
        Dim aCell As New ExcelWrapper.ExcelCell With {.ColNumber = 1, .CellValue = "Poles", .FontSize = 10.5,
            .IsBold = True, .FontColour = Color.Red, .BackColour = Color.Yellow,
            .Alignment = ExcelWrapper.ExcelCell.ExcelAlignment.Centre, .MergedRange = New Point(3, 2)}
        Assert.True(aRow.AddTextCell(aCell))
        aRow.AddTextCell(New ExcelWrapper.ExcelCell With {.ColNumber = 5, .CellValue = "gone"})
        ' Cell 5 is written first, so the check at 853 proves that DeleteCell removed a cell that
        ' existed.
        aRow.DeleteCell(5)

        Dim sht As XSSFSheet = SavedSheet(xf)
        Dim cell As XSSFCell = CType(sht.GetRow(2).GetCell(1), XSSFCell)
        Dim font As XSSFFont = CType(cell.CellStyle.GetFont(sht.Workbook), XSSFFont)
        Assert.Equal("Poles", cell.StringCellValue)
        Assert.Equal(10.5, font.FontHeightInPoints)
        Assert.True(font.IsBold)
        ' 255, 0, 0 is Color.Red and 255, 255, 0 is Color.Yellow, written as RGB bytes.
        Assert.Equal(New Byte() {255, 0, 0}, font.GetXSSFColor().RGB)
        Assert.Equal(New Byte() {255, 255, 0}, CType(cell.CellStyle, XSSFCellStyle).FillForegroundXSSFColor.RGB)
        Assert.Equal(HorizontalAlignment.Center, cell.CellStyle.Alignment)
        Assert.Equal("B3:D4", sht.GetMergedRegion(0).FormatAsString())
        Assert.Null(sht.GetRow(2).GetCell(5))
    End Sub

    <Fact>
    Public Sub AddImageCellPutsThePictureOnTheRow()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        Dim picture As String = ExcelFileTests.TempName(".png")
        ' AddImageCell reads the picture from the ImageSource path, so the bytes must be in a file
        ' first.
        File.WriteAllBytes(picture, Png)
        Dim aRow As New ExcelWrapper.ExcelRow(3)
        sheet.AddRow(aRow)
        aRow.AddImageCell(New ExcelWrapper.ExcelCell With {.ColNumber = 2, .ImageSource = picture})

        Dim sht As XSSFSheet = SavedSheet(xf)
        Dim pict As XSSFPicture = CType(CType(sht.GetDrawingPatriarch(), XSSFDrawing).GetShapes().Single(), XSSFPicture)
        ' The stored picture bytes must equal the file bytes exactly.
        Assert.Equal(Png, pict.PictureData.Data)
        Assert.Equal(3, pict.ClientAnchor.Row1)
        Assert.Equal(2, pict.ClientAnchor.Col1)
    End Sub

    <Fact>
    Public Sub AutosizeColumnFitsTheColumnToItsText()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        Const text As String = "A rather long pole description text"
        sheet.AddRow(0, New Object() {text}, False, ExcelWrapper.ExcelCell.ExcelAlignment.Left)
        ' The text has 35 characters, so the assertion's lower bound is 35 * 256 * 3 \ 4 = 6720
        ' width units.
        sheet.AutosizeColumn(0)

        ' Widths are in 1/256ths of a character.
        Assert.True(SavedSheet(xf).GetColumnWidth(0) >= text.Length * 256 * 3 \ 4)
    End Sub

    <Fact>
    Public Sub DeleteSheetRemovesTheSheetAtTheIndex()
        Dim sheet As ExcelWrapper.WBSheet = Nothing
        Dim xf As ExcelWrapper.ExcelFile = NewFileWithSheet(sheet)
        xf.AddSheet(New ExcelWrapper.WBSheet("Wires"))
        ' Deleting index 0 removes "Poles", so "Wires" moves to index 0 and is the only sheet.
        xf.DeleteSheet(0)

        Dim sht As XSSFSheet = SavedSheet(xf)
        Assert.Equal("Wires", sht.SheetName)
        Assert.Equal(1, sht.Workbook.NumberOfSheets)
    End Sub

End Class
