' Holds the workbook that ExcelRow calls late-bound, through Object, for styles, fonts and
' pictures.
Imports NPOI.SS.Formula.Functions
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.XSSF.UserModel.Extensions
Imports NPOI.Util

Module modExcel

    Friend isXLSX As Boolean = False
    Friend WorkBk As Object


End Module
