' Stands in for the host program, which is not here: its Excel workbook (Foxtable.XLS), which
' hands the writing to the NuGet package NPOI, so the saved file is a real .xls.
Imports System.Collections.Generic
Imports NPOI.HSSF.UserModel

Namespace Foxtable.XLS

    ''' <summary>
    ''' Builds an .xls workbook in memory through NPOI: a Book starts with one sheet, reading a
    ''' Sheet cell creates any missing row and cell, and Cell.Value stores numbers as doubles, dates
    ''' as yyyy-MM-dd text and null as an empty string.
    ''' </summary>
    Public Class Book
        Private ReadOnly book As New HSSFWorkbook()
        Private ReadOnly list As New List(Of Sheet)

        Public Sub New()
            list.Add(New Sheet(book.CreateSheet("Sheet1")))
        End Sub

        Public ReadOnly Property Sheets As List(Of Sheet)
            Get
                Return list
            End Get
        End Property

        ''' <summary>Writes the workbook to a path of the code (its drive points at the drive folder).</summary>
        Public Sub Save(path As String)
            Dim file = Host.MapPath(path)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            Using s = IO.File.Create(file)
                book.Write(s)
            End Using
            Host.Trace("保存 " & file)
        End Sub
    End Class

    Public Class Sheet
        Private ReadOnly sheet As NPOI.SS.UserModel.ISheet

        Friend Sub New(s As NPOI.SS.UserModel.ISheet)
            sheet = s
        End Sub

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Cell
            Get
                Dim r = If(sheet.GetRow(row), sheet.CreateRow(row))
                Return New Cell(If(r.GetCell(col), r.CreateCell(col)))
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly cell As NPOI.SS.UserModel.ICell

        Friend Sub New(c As NPOI.SS.UserModel.ICell)
            cell = c
        End Sub

        Public Property Value As Object
            Get
                Select Case cell.CellType
                    Case NPOI.SS.UserModel.CellType.Numeric : Return cell.NumericCellValue
                    Case NPOI.SS.UserModel.CellType.Boolean : Return cell.BooleanCellValue
                    Case Else : Return cell.StringCellValue
                End Select
            End Get
            Set(value As Object)
                If value Is Nothing OrElse value Is DBNull.Value Then
                    cell.SetCellValue("")
                ElseIf TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Decimal OrElse TypeOf value Is Single Then
                    cell.SetCellValue(CDbl(value))
                ElseIf TypeOf value Is Boolean Then
                    cell.SetCellValue(CBool(value))
                ElseIf TypeOf value Is Date Then
                    cell.SetCellValue(CDate(value).ToString("yyyy-MM-dd"))
                Else
                    cell.SetCellValue(CStr(value))
                End If
            End Set
        End Property
    End Class

End Namespace
