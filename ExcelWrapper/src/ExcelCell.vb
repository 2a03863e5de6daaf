' Describes one spreadsheet cell before it is written: its value, font, colours, alignment,
' position, merge span and an optional image path. ExcelRow.AddTextCell and AddImageCell read
' these properties to build the NPOI cell, style and picture, so a change here takes effect only
' when one of those is called afterwards. The IsString, IsDouble and IsSingle setters keep at most
' one of the three flags True.
Imports System.Drawing
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

#Region "Cell"
Public Class ExcelCell

    ''' <summary>
    ''' Each member equals the matching NPOI HorizontalAlignment value, so AddTextCell can assign it
    ''' straight to the cell style's Alignment.
    ''' </summary>
    Public Enum ExcelAlignment
        Left = HorizontalAlignment.Left
        Centre = HorizontalAlignment.Center
        Right = HorizontalAlignment.Right
    End Enum
#Region " private variables "

    Private _Fontname As String
    Private _FontSize As Double
    Private _CellValue As Object
    Private _MergedRange As Point
    Private _IsBold As Boolean
    Private _BackColour As System.Drawing.Color
    Private _ForeColour As System.Drawing.Color
    Private _SheetRow As XSSFRow
    Private _ColNumber As Integer
    Private _RowNumber As Integer
    Private _Alignment As ExcelAlignment
    Private _ImageSource As String
    Private _IsDouble As Boolean
    Private _IsString As Boolean
    Private _IsSingle As Boolean
    Private xcel As XSSFCell

#End Region
    Public Sub New()

        Try
            Me.BackColour = Color.White
            Me.FontColour = Color.Black
            ' X is the number of columns and Y the number of rows the merged block spans, counted
            ' from this cell, and (0, 0) means no merge. For example X = 3, Y = 2 on a cell at
            ' column 1 in row 5 merges rows 5 to 6 and columns 1 to 3.
            Me.MergedRange = New Point(0, 0)
            Me.ImageSource = ""
            Me.IsBold = False
            Me.Alignment = ExcelAlignment.Left
            Me.FontSize = 11
            ' Setting IsString True already clears the other two flags, and the two False
            ' assignments below do not cascade, since only a True value triggers clearing.
            Me.IsString = True
            Me.IsDouble = False
            Me.IsSingle = False
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, System.Reflection.MethodBase.GetCurrentMethod().Name)
        End Try

    End Sub

    Public Property Fontname() As String
        Get
            Return _Fontname
        End Get
        Set(ByVal value As String)
            _Fontname = value
        End Set
    End Property
    ''' <summary>
    ''' Value of the cell.
    ''' </summary>
    Public Property CellValue() As Object
        Get
            Return _CellValue
        End Get
        Set(ByVal value As Object)
            ' Handed as Object to NPOI's SetCellValue, so its runtime type picks the overload.
            ' Nothing makes AddTextCell fail and return False.
            _CellValue = value
        End Set
    End Property
    Public Property IsBold() As Boolean
        Get
            Return _IsBold
        End Get
        Set(ByVal value As Boolean)
            _IsBold = value
        End Set
    End Property
    Public Property BackColour() As System.Drawing.Color
        Get
            Return _BackColour
        End Get
        Set(ByVal value As System.Drawing.Color)
            _BackColour = value
        End Set
    End Property
    ''' <summary>
    ''' Row that contains the cell
    ''' </summary>
    Friend Property SheetRow() As XSSFRow
        Get
            Return _SheetRow
        End Get
        Set(ByVal value As XSSFRow)
            _SheetRow = value
        End Set
    End Property
    ''' <summary>
    ''' The cells column number
    ''' </summary>
    Public Property ColNumber() As Integer
        Get
            Return _ColNumber
        End Get
        Set(ByVal value As Integer)
            ' Zero-based column index, used as given for CreateCell and for the picture anchor.
            _ColNumber = value
        End Set
    End Property
    ''' <summary>
    ''' The Row number of the cell
    ''' </summary>
    Public Property RowNumber() As Integer
        Get
            Return _RowNumber
        End Get
        Set(ByVal value As Integer)
            ' AddTextCell takes the merge's top row from the owning ExcelRow's RowNumber, not from
            ' this value.
            _RowNumber = value
        End Set
    End Property
    ''' <summary>
    ''' Horizontal alignment of the cell
    ''' </summary>
    Public Property Alignment() As ExcelAlignment
        Get
            Return _Alignment
        End Get
        Set(ByVal value As ExcelAlignment)
            _Alignment = value
        End Set
    End Property

    Public Property FontColour() As System.Drawing.Color
        Get
            Return _ForeColour
        End Get
        Set(ByVal value As System.Drawing.Color)
            _ForeColour = value
        End Set
    End Property
    ''' <summary>
    ''' Merge Accross and down if > 0
    ''' </summary>
    ''' <remarks>if Accross  &gt; 0 or Down &gt; 0 then CellRangeAddress merged</remarks>
    Public Property MergedRange() As Point
        Get
            Return _MergedRange
        End Get
        Set(ByVal value As Point)
            _MergedRange = value
        End Set
    End Property
    Public Property ImageSource() As String
        Get
            Return _ImageSource
        End Get
        Set(ByVal value As String)
            ' A file path opened by AddImageCell. The file must already exist, and its bytes are
            ' stored as a PNG picture.
            _ImageSource = value
        End Set
    End Property
    Public Property FontSize() As Double
        Get
            Return _FontSize
        End Get
        Set(ByVal value As Double)
            _FontSize = value
        End Set
    End Property
    Public Property IsDouble() As Boolean
        Get
            Return _IsDouble
        End Get
        Set(ByVal value As Boolean)
            _IsDouble = value
            ' Only a True value clears the other flags. Those setters receive False and so do not
            ' call back here, which stops the mutual assignments from recursing.
            If value Then
                Me.IsString = False
                Me.IsSingle = False
            End If
        End Set
    End Property
    Public Property IsString() As Boolean
        Get
            Return _IsString
        End Get
        Set(ByVal value As Boolean)
            _IsString = value
            If value Then
                Me.IsDouble = False
                Me.IsSingle = False
            End If
        End Set
    End Property
    Public Property IsSingle() As Boolean
        Get
            Return _IsSingle
        End Get
        Set(ByVal value As Boolean)
            _IsSingle = value
            If value Then
                Me.IsDouble = False
                Me.IsString = False
            End If
        End Set
    End Property
End Class
#End Region
