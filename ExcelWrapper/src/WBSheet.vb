' Wraps one worksheet of the workbook and fills it row by row from arrays or a DataTable. Sheet
' must be assigned before rows are added. Each AddRow creates an ExcelRow, binds it to a new NPOI
' row, and writes one ExcelCell per array entry. AddDataTable builds on that, writing column names
' as a bold, centred header in row 0 and each data row beneath it.
Imports System.Drawing
Imports NPOI.XSSF.UserModel

#Region "ExcelSheet"
Public Class WBSheet

    Private _Sheet As XSSFSheet
    Private _Name As String
    Private _HeaderBackColour As Color
    Private _FontColour As Drawing.Color

    Sub New(ByVal nm As String)

        Try
            Name = nm
            ' Used as the background of header cells written by AddRow.
            HeaderBackColour = Color.Green
            FontColour = Color.Black
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Friend Property Sheet() As XSSFSheet
        Get
            Return _Sheet
        End Get
        Set(ByVal value As XSSFSheet)
            _Sheet = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property HeaderBackColour() As Color
        Get
            Return _HeaderBackColour
        End Get
        Set(ByVal value As Color)
            _HeaderBackColour = value
        End Set
    End Property
    Public Property FontColour() As Color
        Get
            Return _FontColour
        End Get
        Set(ByVal value As Color)
            _FontColour = value
        End Set
    End Property

    ''' <summary>
    ''' Adds an empty row to the sheet and stores the XSSFRow in aRow
    ''' </summary>
    Public Sub AddRow(ByRef aRow As ExcelRow)

        Try
            ' This binds the ExcelRow to its NPOI row, and ExcelRow.AddTextCell and AddImageCell
            ' rely on xRow being set here.
            aRow.xRow = Sheet.CreateRow(aRow.RowNumber)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    ''' <summary>
    ''' Adds an row to a sheet with text cell values taken from Things
    ''' Things should be an array of objects usually just strings
    ''' </summary>
    ''' <param name="IsHeader">If IsHeader is true then all cell back colours will be HeaderBackColour and the font is bold</param>
    Public Function AddRow(ByVal RowIndex As Integer, ByVal Things() As Object, ByVal IsHeader As Boolean, ByVal Alignment As ExcelWrapper.ExcelCell.ExcelAlignment) As Boolean

        Try
            Dim l As Short = 0
            Dim AllOK As Boolean = True
            Dim aRow As New ExcelRow(RowIndex)

            AddRow(aRow)
            ' The array position becomes the zero-based column. The Short counter overflows past
            ' 32767 entries, which lands in the Catch.
            For l = 0 To Things.Length - 1

                Dim aCell As New ExcelCell
                With aCell

                    .ColNumber = l
                    .RowNumber = aRow.RowNumber
                    ' DBNull entries are skipped, so that column gets no cell at all. Other cells
                    ' keep ExcelCell's white background unless this is a header.
                    If Not IsDBNull(Things(l)) Then
                        .CellValue = Things(l)
                        If IsHeader Then
                            .BackColour = Me.HeaderBackColour
                            .IsBold = True
                        Else
                            .IsBold = False
                        End If
                        .Alignment = Alignment
                        ' AllOK turns False once any cell fails. Each failed cell has already
                        ' shown its own message.
                        If Not aRow.AddTextCell(aCell) Then AllOK = False
                    End If
                End With
            Next
            Return AllOK
        Catch ex As Exception
            ' Falling out of the Catch returns the Boolean default False.
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Function
    Public Sub DeleteRow()

        Try
            Throw New NotImplementedException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    ''' <summary>
    ''' Add a DataTable to an Excel Sheet
    ''' </summary>
    Public Sub AddDataTable(ByVal aTable As DataTable)

        Try
            ' With no columns, colnames is an empty array, giving a header row with no cells.
            Dim colcount As Short = aTable.Columns.Count
            Dim colnames(colcount - 1) As String
            Dim i As Integer
            For i = 0 To colcount - 1

                colnames(i) = aTable.Columns(i).ColumnName
            Next

            If Not AddRow(0, colnames, True, ExcelCell.ExcelAlignment.Centre) Then
                MsgBox("Error adding a cell in Header row", MsgBoxStyle.Information, "Add Table to excel")
            End If
            ' Data rows follow the header one to one, so a table with three rows fills sheet rows
            ' 1 to 3 beneath row 0.
            i = 0
            For Each r As DataRow In aTable.Rows

                i += 1
                ' Each failing row gets its own message here, after the cells' own messages, and
                ' the loop carries on with the next row.
                If Not AddRow(i, r.ItemArray, False, ExcelCell.ExcelAlignment.Left) Then
                    MsgBox("Error adding a cell in row " & i, MsgBoxStyle.Information, "Add Table to excel")
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub
    Public Sub AutosizeColumn(ByVal ColNumber As Short)


        ' Unlike the other methods this has no Try, so errors such as an unset sheet reach the
        ' caller.
        _Sheet.AutoSizeColumn(ColNumber)
    End Sub

End Class
#End Region
