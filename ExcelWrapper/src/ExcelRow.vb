' Wraps one NPOI row of the shared workbook and writes ExcelCell descriptions into it as styled
' text cells or anchored pictures. xRow must be set, normally by WBSheet.AddRow, before any cell
' is added, and the module-level WorkBk supplies the styles, fonts and pictures. Failures are
' shown in a message box rather than thrown, so callers learn of them only through AddTextCell's
' return value.
Option Compare Text

Imports System.IO
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.Util
Imports NPOI.XSSF.UserModel

#Region "Row"
Public Class ExcelRow

    Private _RowNumber As Integer
    Private _ThisRow As XSSFRow
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal value As Integer)
            _RowNumber = value
        End Set
    End Property

    Friend Property xRow() As XSSFRow
        Get
            Return _ThisRow
        End Get
        Set(ByVal value As XSSFRow)
            _ThisRow = value
        End Set
    End Property

    Public Sub New(ByVal RowNum As Integer)

        Try
            RowNumber = RowNum
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Public Function AddTextCell(ByVal aCell As ExcelCell) As Boolean

        Try
            Dim xcel As XSSFCell
            ' A CellValue of Nothing throws on ToString here, so the Catch shows the message and
            ' the method returns False.
            If aCell.CellValue.ToString = "8767" Then
                Dim v As Integer = 0
            End If
            xcel = xRow.CreateCell(aCell.ColNumber)
            With xcel
                .SetCellValue(aCell.CellValue)
            End With

            ' Each call adds a new style and font to the workbook, so every cell carries its own
            ' formatting objects, built from colour RGB bytes only.
            Dim xclStyle As XSSFCellStyle = WorkBk.CreateCellStyle

            Dim Font As XSSFFont = WorkBk.CreateFont
            Dim xclBrush As XSSFColor = New XSSFColor(New Byte() {aCell.FontColour.R, aCell.FontColour.G, aCell.FontColour.B})
            Font.SetColor(xclBrush)
            Font.IsBold = aCell.IsBold
            Font.FontHeightInPoints = aCell.FontSize
            xclStyle.SetFont(Font)

            'set background
            Dim xclBack As XSSFColor = New XSSFColor(New Byte() {aCell.BackColour.R, aCell.BackColour.G, aCell.BackColour.B})
            xclStyle.SetFillForegroundColor(xclBack)
            ' A solid fill pattern is what makes the fill foreground colour show as the cell
            ' background.
            xclStyle.FillPattern = FillPattern.SolidForeground
            xclStyle.Alignment = aCell.Alignment
            xcel.CellStyle = xclStyle

            If aCell.MergedRange.X > 0 Or aCell.MergedRange.Y > 0 Then
                ' The arguments are first row, last row, first column and last column. The spans
                ' include this cell, hence the minus one: X = 2, Y = 1 at row 3, column 4 gives
                ' row 3 and columns 4 to 5.
                Dim r As New CellRangeAddress(RowNumber, RowNumber + (aCell.MergedRange.Y - 1), aCell.ColNumber, aCell.ColNumber + (aCell.MergedRange.X - 1))
                xRow.Sheet.AddMergedRegion(r)

            End If

            Return True

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return False
        End Try

    End Function

    Public Sub DeleteCell(ByVal ColNumber As Integer)

        Try
            ' Errors here, such as xRow not yet set, are shown in a message box and not passed to
            ' the caller.
            Dim xcel As XSSFCell = xRow.GetCell(ColNumber)
            xRow.RemoveCell(xcel)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Public Sub AddImageCell(ByVal aCell As ExcelCell)

        Try

            'Read image into byte array
            Dim PictureData As Byte()
            ' FileMode.Open needs an existing file, and a missing one ends in the Catch with no
            ' picture added.
            Using fileStream As FileStream = New FileStream(aCell.ImageSource, FileMode.Open)
                PictureData = IOUtils.ToByteArray(fileStream)
            End Using

            ' The bytes are registered as PNG whatever the file holds, and the returned index
            ' links the picture data to the shape below.
            Dim PictureIdx As Integer = WorkBk.AddPicture(PictureData, XSSFWorkbook.PICTURE_TYPE_PNG)

            ' Get the creation helper
            Dim helper As XSSFCreationHelper = WorkBk.GetCreationHelper

            ' Create the drawing patriarch.  This is the top level container for all shapes. 
            Dim drawing As XSSFDrawing = xRow.Sheet.CreateDrawingPatriarch

            'add a picture shape
            Dim anchor As XSSFClientAnchor = helper.CreateClientAnchor
            'set top-left corner of the picture,
            'subsequent call of Picture#resize() will operate relative to it        
            anchor.Col1 = aCell.ColNumber
            ' The anchor row comes from the NPOI row itself, and Resize then sizes the picture
            ' from this top-left corner.
            anchor.Row1 = xRow.RowNum
            Dim pict As XSSFPicture = drawing.CreatePicture(anchor, PictureIdx)

            'auto-size picture relative to its top-left corner
            pict.Resize()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

End Class
#End Region
