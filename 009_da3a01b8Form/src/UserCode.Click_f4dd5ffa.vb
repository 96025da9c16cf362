' Exports the visible columns and filtered rows of the 录入表 grid to an Excel workbook, below the
' grid's own header rows. It then saves the workbook to a fixed path and starts a process on the
' saved file.
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' 在控件被单击时发生
    ''' </summary>
    ''' <param name="e">事件参数，使用e.Form访问表单，e.Sender访问触发事件的控件</param>
    ''' <remarks></remarks>
    Public Sub Click_f4dd5ffa(ByVal e As Foxtable.ControlEventArgs)

        Dim c, col, row As Integer
        Dim myt As Table = Vars("录入表")
        ' Data starts below the header that CreateSheetHeader writes, so grid row 0 goes to sheet
        ' row hc.
        Dim hc As Integer = myt.HeaderRows
        '创建工作簿
        Dim book As New Foxtable.XLS.Book()
        '创建工作表
        Dim s As Foxtable.XLS.Sheet = book.Sheets(0)

        '输出表头，会自动合并单元格
        myt.CreateSheetHeader(s, 0, 0, True) '实际上可以省略第二、第三个参数，默认即从工作表左上角单元格开始创建。

        '循环所有列
        For col = 0 To myt.Cols.Count - 1
            '仅当当前列可见时才输出
            If myt.Cols(col).Visible = True Then
                '循环所有数据行
                For row = 0 To myt.Rows.Count(True) - 1
                    '写入一个单元格的值
                    s(row + hc, c).Value = myt(row, col, True)
                Next
                ' c counts only visible columns, so hidden columns leave no gap in the sheet.
                c = c + 1
            End If
        Next
        '导出工作簿
        book.Save("c:\reports\test.xls")

        '启动xls进程
        Dim p As New Foxtable.Process()
        p.File = "c:\reports\test.xls"

        p.Start()

    End Sub
End Module
