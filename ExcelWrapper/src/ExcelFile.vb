' Wraps one Excel file in an NPOI workbook and turns its sheets into DataTables. The constructor
' picks the XLSX or XLS workbook type from the file extension, and loads the file if it already
' exists. Option Compare Text makes that extension check case-insensitive, so ".XLSX" also
' matches. AddSheet and DeleteSheet change only the workbook in memory, and nothing reaches disk
' until Save. GetSheet reads row 0 for the column layout, then reads each later row into a
' DataTable, and rebuilds the table when a value does not fit its column's type. Errors show a
' message box instead of propagating to the caller.
Option Compare Text
Imports System.Reflection
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.OpenXmlFormats.Spreadsheet
Imports NPOI.XSSF.UserModel
Imports NPOI.XSSF

Public Class ExcelFile
    Private _Filename As String
    Dim _SheetNames As List(Of String)
    Private _FirstRowIsHeaders As Boolean
    Private _Maxrows As Integer
    ''' <summary>
    ''' The defaults are headers on and a 100000 row cap. OverWrite deletes the file first, so the
    ''' workbook starts empty instead of being loaded. isXLSX must be set before OpenExistingFile
    ''' runs, because that method reads it to pick the reader. It then replaces the empty workbook
    ''' created here.
    ''' </summary>
    Public Sub New(ByVal FileName As String, Optional ByVal OverWrite As Boolean = False)
        Try
            FirstRowIsHeaders = True
            Maxrows = 100000
            If OverWrite Then
                If File.Exists(FileName) Then File.Delete(FileName)
            End If
            If Path.GetExtension(FileName) = ".xlsx" Then
                WorkBk = New XSSFWorkbook
                isXLSX = True
            ElseIf Path.GetExtension(FileName) = ".xls" Then
                WorkBk = New HSSFWorkbook()
                isXLSX = False
            Else
                MsgBox("Invalid file name", MsgBoxStyle.Information, "Excel file")
            End If

            ' Under this policy, getcell returns Nothing for undefined cells, and GetSheet relies
            ' on that by testing each cell with IsNothing. OpenExistingFile sets it again because
            ' it builds a new workbook object.
            WorkBk.missingcellpolicy = MissingCellPolicy.RETURN_NULL_AND_BLANK
            Me.Filename = FileName
            If File.Exists(FileName) Then
                OpenExistingFile()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(value As String)
            _Filename = value
        End Set
    End Property
    Public Property SheetNames As List(Of String)
        Get
            Return _SheetNames
        End Get
        Set(value As List(Of String))
            ' The setter copies the incoming list, so later changes to the caller's list do not
            ' alter the stored names.
            _SheetNames = New List(Of String)
            _SheetNames.AddRange(value)
        End Set
    End Property
    Property FirstRowIsHeaders As Boolean
        Get
            Return _FirstRowIsHeaders
        End Get
        Set(value As Boolean)
            _FirstRowIsHeaders = value
        End Set
    End Property
    Public Property Maxrows As Integer
        Get
            Return _Maxrows
        End Get
        Set(value As Integer)
            _Maxrows = value
        End Set
    End Property

    ''' <summary>
    ''' Each character in the array is replaced with an underscore, so "Q1/Q2" becomes the sheet
    ''' "Q1_Q2". A sheet already using the cleaned name is removed first, so the new sheet replaces
    ''' it. The created sheet is handed back through Sheet.Sheet.
    ''' </summary>
    Public Sub AddSheet(ByRef Sheet As WBSheet)
        Try
            Dim nm As String = Sheet.Name
            Dim chrs() As Char = {"["c, "\"c, "/"c, "*"c, "?"c, ":"c, "]"c, "'"c}
            For Each c As Char In chrs
                nm = nm.Replace(c, "_")
            Next
            RemoveAnyExistingSheet(nm)
            Dim shtwb As XSSFSheet = WorkBk.CreateSheet(nm)
            Sheet.Sheet = shtwb
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ExcelWrapper.AddSheet")
        End Try
    End Sub


    ''' <summary>
    ''' Finds the sheet by name and removes it at its index. If no sheet has that name, nothing
    ''' changes.
    ''' </summary>
    Private Sub RemoveAnyExistingSheet(nm As String)
        Try
            Dim shtwb As XSSFSheet = WorkBk.getSheet(nm)
            If IsNothing(shtwb) = False Then
                Dim Index As Short = WorkBk.getSheetIndex(nm)
                WorkBk.removeSheetAt(Index)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ExcelWrapper.RemoveAnyExistingSheet")
        End Try
    End Sub

    ''' <summary>
    ''' Index is zero-based, matching GetSheet(Index).
    ''' </summary>
    Public Sub DeleteSheet(ByVal Index As Integer)
        Try
            WorkBk.RemoveSheetAt(Index)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' FileMode.Create creates the file or truncates it, so the whole file on disk is replaced by
    ''' the in-memory workbook.
    ''' </summary>
    Public Sub Save()
        Try
            Using fs As New System.IO.FileStream(Filename, System.IO.FileMode.Create)
                WorkBk.Write(fs)
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the file as last saved with its associated application. Unsaved changes are not shown.
    ''' </summary>
    Public Sub OpenInViewer()
        System.Diagnostics.Process.Start(Me.Filename)
    End Sub
    ''' <summary>
    ''' The stream is closed as soon as the workbook is constructed. SheetNames is then rebuilt in
    ''' workbook order.
    ''' </summary>
    Private Sub OpenExistingFile()
        Try
            Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read)
                If isXLSX Then
                    WorkBk = New XSSFWorkbook(fs)
                Else
                    WorkBk = New HSSFWorkbook(fs)
                End If
            End Using
            WorkBk.missingcellpolicy = MissingCellPolicy.RETURN_NULL_AND_BLANK
            Dim lst As New List(Of String)
            For i = 0 To WorkBk.Count - 1
                lst.Add(WorkBk.GetSheetAt(i).SheetName)
            Next
            SheetNames = lst
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Sub

    ''' <summary>
    ''' Same as GetSheet(0, dicTypes).
    ''' </summary>
    Public Function GetFirstSheet(Optional ByVal dicTypes As Dictionary(Of Short, Type) = Nothing) As DataTable
        Return GetSheet(0, dicTypes)
    End Function
    ''' <summary>
    ''' Resolves the zero-based index to a sheet name and reads the sheet by that name.
    ''' </summary>
    Public Function GetSheet(ByVal Index As Integer, Optional ByVal dicTypes As Dictionary(Of Short, Type) = Nothing) As DataTable
        Return GetSheet(WorkBk.GetSheetName(Index), dicTypes)
    End Function

    ''' <summary>
    ''' dicTypes maps zero-based column indexes to forced column types, and is copied into dDict so
    ''' retries can add entries without touching the caller's dictionary. Returns Nothing when the
    ''' sheet is missing or has no row 0.
    ''' </summary>
    Public Function GetSheet(ByVal ShtName As String, Optional ByVal dicTypes As Dictionary(Of Short, Type) = Nothing) As DataTable
        Try
            Dim dDict As Dictionary(Of Short, Type)
            Dim c_row As Integer
            If IsNothing(dicTypes) = False Then
                dDict = New Dictionary(Of Short, Type)(dicTypes)
            End If
' Restart point: each pass builds a fresh table, using whatever types dDict holds by then.
Again:
            Dim dtConv As New DataTable
            dtConv.TableName = "Table_" & ShtName
            Dim Sht As Object
            Sht = WorkBk.getsheet(ShtName)
            If Not IsNothing(Sht) Then
                If Not IsDBNull(Sht.getrow(0)) AndAlso Not IsNothing(Sht.getrow(0)) Then
                    ' The column count runs to the last cell of row 0 alone, blank cells between
                    ' included. Cells further right in later rows are never read.
                    Dim columnCount As Integer = Sht.getrow(0).LastCellNum
                    For i As Integer = 0 To columnCount - 1
                        Dim newColumn = New DataColumn()
                        Dim colname As String
                        If FirstRowIsHeaders Then


                            ' A missing header cell reads as blank, so the table names that column.
                            colname = Sht.getrow(0).getcell(i, MissingCellPolicy.CREATE_NULL_AS_BLANK).stringcellvalue.ToString().Trim()
                            ' With headers on, data starts at row 1.
                            c_row = 1
                            If IsNothing(dDict) = False Then
                                If dDict.ContainsKey(i) Then
                                    newColumn.DataType = dDict(i)
                                Else
                                    Try
                                        ' The column type is sampled from row 1. If that row is
                                        ' missing, the exception falls back to String.
                                        newColumn.DataType = SetColumnDataType(newColumn, Sht.getrow(1).getcell(i), dDict)
                                    Catch ex As Exception
                                        newColumn.DataType = GetType(System.String)
                                    End Try
                                End If
                            Else
                                Try
                                    newColumn.DataType = SetColumnDataType(newColumn, Sht.getrow(1).getcell(i), dDict)
                                Catch ex As Exception
                                    newColumn.DataType = GetType(System.String)
                                End Try
                            End If


                        Else
                            ' Without headers, columns are named Column0, Column1 and so on, and
                            ' row 0 is read as data.
                            colname = "Column" + i.ToString()
                            c_row = 0
                            If IsNothing(dDict) = False Then
                                If dDict.ContainsKey(i) Then
                                    newColumn.DataType = dDict(i)
                                Else
                                    newColumn.DataType = SetColumnDataType(newColumn, Sht.getrow(0).getcell(i), dDict)
                                End If
                            Else
                                newColumn.DataType = SetColumnDataType(newColumn, Sht.getrow(0).getcell(i), dDict)
                            End If
                        End If
                        newColumn.ColumnName = colname
                        dtConv.Columns.Add(newColumn)
                    Next

                    Dim dr As DataRow
                    ' Reading stops at the first missing row, so a gap ends the table early.
                    ' Maxrows caps the row index, not the count: with headers and Maxrows 100000,
                    ' rows 1 to 99999 are read, which is 99999 data rows.
                    Do While Not IsDBNull(Sht.getrow(c_row)) AndAlso Not IsNothing(Sht.getrow(c_row)) AndAlso c_row < Maxrows
                        dr = dtConv.NewRow()
                        For cColumn As Integer = 0 To columnCount - 1
                            ' A cell that is Nothing leaves its DataRow field as DBNull.
                            Dim cell As Object = Sht.getrow(c_row).getcell(cColumn)
                            If IsDBNull(cell) = False Then
                                If IsNothing(cell) = False Then
                                    Try
                                        ' NPOI reports date cells as Numeric, so they arrive as
                                        ' their numeric serial value.
                                        Select Case cell.celltype
                                            Case NPOI.SS.UserModel.CellType.Numeric

                                                dr(cColumn) = Sht.getrow(c_row).getcell(cColumn).numericcellvalue
                                            Case (NPOI.SS.UserModel.CellType.String)
                                                dr(cColumn) = Sht.getrow(c_row).getcell(cColumn).stringcellvalue
                                            Case NPOI.SS.UserModel.CellType.Boolean
                                                dr(cColumn) = Sht.getrow(c_row).getcell(cColumn).booleancellvalue

                                            Case (NPOI.SS.UserModel.CellType.Formula)
                                                If isXLSX Then
                                                    ' Each formula cell is evaluated to its current
                                                    ' result, rather than reading any cached value.
                                                    Dim xlsxEvaluator As XSSFFormulaEvaluator = WorkBk.getcreationhelper().createformulaevaluator()
                                                    Dim cellforEval As XSSFCell = Sht.getrow(c_row).getcell(cColumn)
                                                    Dim cmt As CellValue = xlsxEvaluator.Evaluate(cellforEval)
                                                    ' The evaluated result is stored as its own type.
                                                    Select Case cmt.CellType
                                                        Case CellType.String : dr(cColumn) = cmt.StringValue
                                                        Case CellType.Boolean : dr(cColumn) = cmt.BooleanValue
                                                        Case Else : dr(cColumn) = cmt.NumberValue
                                                    End Select
                                                Else
                                                    Dim evaluator As HSSFFormulaEvaluator = WorkBk.getcreationhelper().createformulaevaluator()
                                                    Dim cellforEval As HSSFCell = Sht.getrow(c_row).getcell(cColumn)
                                                    Dim cmt As CellValue = evaluator.Evaluate(cellforEval)
                                                    Select Case cmt.CellType
                                                        Case CellType.String : dr(cColumn) = cmt.StringValue
                                                        Case CellType.Boolean : dr(cColumn) = cmt.BooleanValue
                                                        Case Else : dr(cColumn) = cmt.NumberValue
                                                    End Select
                                                End If
                                            ' Remaining cell types, such as Blank, are read as
                                            ' text.
                                            Case Else
                                                dr(cColumn) = Sht.getrow(c_row).getcell(cColumn).stringcellvalue
                                        End Select
                                    Catch aex As ArgumentException
                                        If dDict.ContainsKey(cColumn) Then dDict.Remove(cColumn)
                                        dDict.Add(cColumn, GetType(System.String))
                                        GoTo Again
                                    Catch ex As Exception
                                        ' Any other error is reported, the cell is left empty, and
                                        ' reading continues with the next cell.
                                        MsgBox("Error processing row " & c_row.ToString & "column " & cColumn, MsgBoxStyle.Information, "Excel")
                                    End Try
                                End If

                            End If


                        Next

                        dtConv.Rows.Add(dr)
                        c_row += 1
                    Loop
                    ' Returns a copy of the table.
                    Return dtConv.Copy
                End If
            End If
            Return Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Function
    ''' <summary>
    ''' Returns String when the sample cell is missing, or when dDict is Nothing. Without a caller
    ''' dictionary, every inferred column is therefore String. Formula cells are typed String
    ''' because their result type is only known after evaluation. For example, if a dictionary was
    ''' passed but lacks this column, and the row 1 cell holds 3.5, the column becomes Double.
    ''' </summary>
    Private Function SetColumnDataType(ByVal dc As DataColumn, ByVal cell As Object, ByVal dDict As Dictionary(Of Short, Type)) As Type
        Try
            If IsNothing(cell) OrElse (IsNothing(cell) = False AndAlso IsNothing(dDict)) Then Return GetType(System.String)
            Dim typ As Type
            Select Case cell.celltype
                Case NPOI.SS.UserModel.CellType.Numeric
                    typ = GetType(System.Double)
                Case NPOI.SS.UserModel.CellType.String, NPOI.SS.UserModel.CellType.Formula
                    typ = GetType(System.String)
                Case NPOI.SS.UserModel.CellType.Boolean
                    typ = GetType(System.Boolean)
                Case Else
                    typ = GetType(System.String)
            End Select
            Return typ
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, MethodBase.GetCurrentMethod().Name)
        End Try
    End Function

End Class
