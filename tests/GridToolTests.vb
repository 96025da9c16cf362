' Jobs F1-F7: the grid tools on the forms where their handlers sit (search, font size, column
' groups, sum of a selection, undo/redo/fill), the export to .xls and the printed slips.
Imports NPOI.HSSF.UserModel
Imports SWF = System.Windows.Forms
Imports WF = Foxtable.WinForm

Public Class GridToolTests

    ''' <summary>Opens 工业单据 from the ribbon (销售出库) with a header and its lines typed in the grid.</summary>
    Private Shared Function OpenSlip(ParamArray lines As Object()()) As WF.Form
        ' The ribbon click opens 工业单据 first. The form is fetched afterwards and returned, so a
        ' test can click that form's buttons.
        Click("销售出库")
        Dim f = Forms("工业单据")
        ' One header row gets the number X001. Every line added below carries the same 单据编号 X001.
        Dim h = Tables("主表").AddNew()
        h("单据编号") = "X001"
        h("单位名称") = "甲公司"
        h("送货地点") = "南京路1号"
        h("日期") = #3/5/2011#
        Dim t = Tables("工业单据_Table1")
        ' Each line is {name, quantity, unit price}. The name fills both 科目名称 and 存货名称, and 金额 is
        ' computed here as quantity × price, so {"钢板", 2, 10} gives 20. With no lines, only the
        ' header row is added.
        For Each l In lines
            Dim r = t.AddNew()
            r("单据编号") = "X001"
            r("科目名称") = l(0)
            r("存货名称") = l(0)
            r("数量") = l(1)
            r("单价") = l(2)
            r("金额") = l(1) * l(2)
        Next
        Return f
    End Function

    <Fact>
    Public Sub F1_SearchBoxFiltersTheGrid()
        Ui.Run(Sub()
                   ' Two of the three names contain 东. Typing 东 must therefore leave 2 rows, and
                   ' clearing the box must bring back all 3.
                   For Each n In {"东方机械", "西城建材", "东海商贸"}
                       DataTables("单位名称").AddNew()("单位名称0") = n
                   Next
                   Forms("单位名称").Open()
                   Dim f = Forms("单位名称")
                   Dim t = Tables("单位名称_Table1")
                   Assert.Equal(3, t.Rows.Count)
                   CType(f.Controls("TextBox1"), WF.TextBox).Text = "东"
                   Assert.Equal(2, t.Rows.Count)
                   CType(f.Controls("TextBox1"), WF.TextBox).Text = ""
                   Assert.Equal(3, t.Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub F2_FontSizeBoxResizesTheGrid()
        Ui.Run(Sub()
                   Forms("单位名称").Open()
                   ' Choosing 16 must change the grid font and also be kept in Vars("字体大小"). The &
                   ' "" turns that variable into a string for the comparison.
                   CType(Forms("单位名称").Controls("字体大小"), WF.ComboBox).Text = "16"
                   Assert.Equal(16.0F, Tables("单位名称_Table1").Font.Size)
                   Assert.Equal("16", Vars("字体大小") & "")
                   ' A box cleared or mistyped on the way to a new size leaves the font as it is.
                   For Each typed In {"", "1a", "0"}
                       CType(Forms("单位名称").Controls("字体大小"), WF.ComboBox).Text = typed
                   Next
                   Assert.Equal(16.0F, Tables("单位名称_Table1").Font.Size)
               End Sub)
    End Sub

    <Fact>
    Public Sub F3_CheckBoxesShowAndHideColumnGroups()
        Ui.Run(Sub()
                   Dim f = OpenSlip()
                   Dim t = Tables("工业单据_Table1")
                   CType(f.Controls("外币结算"), WF.CheckBox).Checked = True
                   Assert.True(t.Cols("汇率").Visible, "汇率")
                   CType(f.Controls("外币结算"), WF.CheckBox).Checked = False
                   Assert.False(t.Cols("币种").Visible Or t.Cols("汇率").Visible Or t.Cols("原币金额").Visible)
                   Click(f, "辅助核算")
                   Assert.True(t.Cols("辅助单位").Visible And t.Cols("辅助数量").Visible)
               End Sub)
    End Sub

    <Fact>
    Public Sub F4_SumOfTheSelectedCells()
        Ui.Run(Sub()
                   Dim f = OpenSlip({"钢板", 2, 10}, {"螺栓", 3, 1.5}, {"垫圈", 4, 0.25})
                   Dim t = Tables("工业单据_Table1")
                   ' This selects rows 0–1 from column 数量 to column 金额. With 数量, 单价 and 金额 in that
                   ' block, the sum is (2+3) + (10+1.5) + (20+4.5) = 41. The third line (4, 0.25,
                   ' 1) lies outside the selection.
                   t.DataGrid.SelectCells(0, t.Cols("数量").Index, 1, t.Cols("金额").Index)
                   Click(f, "求和")
                   Assert.Equal("41", Ui.Messages.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub F5_UndoRedoAndRepeatFill()
        Ui.Run(Sub()
                   Dim f = OpenSlip({"钢板", 2, 10}, {"螺栓", 3, 1.5})
                   Dim t = Tables("工业单据_Table1")
                   ' Row 1 (螺栓) goes from 3 to 7. 撤销 must restore 3, and 重做 must bring back 7.
                   t.DataGrid.EditCell(1, "数量", 7)
                   Click(f, "撤销")
                   Assert.Equal(3.0, t.Rows(1)("数量"))
                   Click(f, "重做")
                   Assert.Equal(7.0, t.Rows(1)("数量"))
                   ' A fill over rows 0–1 of 单价 copies the first row's 10 over row 1's 1.5.
                   t.DataGrid.SelectCells(0, t.Cols("单价").Index, 1, t.Cols("单价").Index)
                   Click(f, "填充")
                   Assert.Equal(10.0, t.Rows(1)("单价"))
                   ' 存货名称 refuses a fill: the message appears and row 1 keeps 螺栓.
                   t.DataGrid.SelectCells(0, t.Cols("存货名称").Index, 1, t.Cols("存货名称").Index)
                   Click(f, "填充")
                   Assert.Equal("本列只能逐个输入,不能填充!", Ui.Messages.Last())
                   Assert.Equal("螺栓", t.Rows(1)("存货名称"))
               End Sub)
    End Sub

    <Fact>
    Public Sub F6_ExportWritesTheVisibleCells()
        Ui.Run(Sub()
                   Dim f = OpenSlip({"钢板", 2, 10}, {"螺栓", 3, 1.5})
                   Dim t = Tables("工业单据_Table1")
                   ' The 存货名称 list, once closed, leaves 录入表 to the slip's own lines.
                   Click(f, "存货名称") : Forms("存货名称").Close()
                   ' The export writes test.xls in the reports folder under Host.DriveFolder and
                   ' then opens it, which Host.Log records.
                   Click(f, "导出Excel")
                   Dim file = IO.Path.Combine(Host.DriveFolder, "reports", "test.xls")
                   Using s = IO.File.OpenRead(file)
                       Dim sheet = New HSSFWorkbook(s).GetSheetAt(0)
                       Dim visible = t.Cols.Where(Function(c) c.Visible).Select(Function(c) c.Name).ToList()
                       ' Only visible columns are written, in grid order. So the header row has
                       ' one cell per visible column, and the test finds each column by its index
                       ' in that list.
                       Assert.Equal(visible.Count, sheet.GetRow(0).LastCellNum)
                       Dim qty = visible.IndexOf("数量"), item = visible.IndexOf("存货名称")
                       Assert.Equal("数量", sheet.GetRow(0).GetCell(qty).StringCellValue)
                       ' Row 0 of the sheet is the header, so the second slip line (螺栓, quantity
                       ' 3) sits in sheet row 2.
                       Assert.Equal("螺栓", sheet.GetRow(2).GetCell(item).StringCellValue)
                       Assert.Equal(3.0, sheet.GetRow(2).GetCell(qty).NumericCellValue)
                   End Using
                   Assert.Contains("打开文件 " & file, Host.Log)
               End Sub)
    End Sub

    <Fact>
    Public Sub F7_SlipPrintsItsLinesTotalAndCapitals()
        Ui.Run(Sub()
                   Dim f = OpenSlip({"钢板", 2, 600}, {"螺栓", 3, 11.5})
                   ' Until 打印设置 holds a row count and a row height, printing is refused with a
                   ' prompt.
                   Click(f, "出库单")
                   Assert.Equal("请先在打印设置里设置打印行数和行高!", Ui.Messages.Last())
                   Click(f, "打印设置")
                   Dim p = Forms("打印设置")
                   CType(p.Controls("每页行数"), WF.TextBox).Text = "5"
                   CType(p.Controls("行高"), WF.TextBox).Text = "8"
                   CType(p.Controls("左边距"), WF.TextBox).Text = "20"
                   ' Closing the settings form must store the typed values in the first 打印设置 row.
                   p.Close()
                   Assert.Equal(5, DataTables("打印设置").DataRows(0)("每页行数"))
                   Click(f, "出库单")
                   ' The lines give 2 × 600 = 1200 and 3 × 11.5 = 34.5, a total of 1234.5. It must
                   ' print as 1,234.50 and in capitals as 壹仟贰佰叁拾肆元伍角, and printing must neither
                   ' add nor drop grid rows.
                   Dim text = PrintDoc.Last.Text
                   Assert.Contains("收货单位:甲公司", text)
                   Assert.Contains("螺栓", text)
                   Assert.Contains("1,234.50", text)
                   Assert.Contains("合计", text)
                   Assert.Contains("大写:壹仟贰佰叁拾肆元伍角", text)
                   Assert.Equal(2, Tables("工业单据_Table1").Rows.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub F7_SlipOverSeveralPagesKeepsItsLines()
        Ui.Run(Sub()
                   ' The lines total 1 + 2 + 3 = 6 (陆元整). At two lines a page, the three lines and
                   ' the 合计 line need two pages.
                   Dim f = OpenSlip({"钢板", 1, 1}, {"螺栓", 1, 2}, {"垫圈", 1, 3})
                   Click(f, "打印设置")
                   Dim p = Forms("打印设置")
                   CType(p.Controls("每页行数"), WF.TextBox).Text = "2"
                   CType(p.Controls("行高"), WF.TextBox).Text = "8"
                   p.Close()
                   For Each slip In {"入库单", "出库单"}
                       Click(f, slip)
                       ' Each page: the column heads, its lines, then the amount in words.
                       Dim pages = PrintDoc.Last.Body.Children.Select(Function(c) c.Content.Split(CChar(vbLf))).Where(Function(l) l.Last().StartsWith("大写:陆元整")).ToList()
                       Assert.Equal(2, pages.Count)
                       Assert.All(pages, Sub(l) Assert.Contains("数量", l(0)))
                       Assert.Contains("螺栓", pages(0)(pages(0).Length - 2))
                       Assert.Contains("合计", pages(1)(pages(1).Length - 2))
                       Assert.Equal(3, Tables("工业单据_Table1").Rows.Count)
                   Next
               End Sub)
    End Sub

    <Fact>
    Public Sub F7_CapitalFigures()
        ' 100003 and 102000000 check the 零 written between nonzero digits across the 万 and 亿
        ' groups. 10050.06 checks a zero 角 before the 分, and 0.5 checks a value with no 元 part.
        Assert.Equal("壹仟贰佰叁拾肆元伍角", ChineseFunctions.CUMoney(1234.5))
        Assert.Equal("壹拾万零叁元整", ChineseFunctions.CUMoney(100003))
        Assert.Equal("壹万零伍拾元零陆分", ChineseFunctions.CUMoney(10050.06))
        Assert.Equal("伍角", ChineseFunctions.CUMoney(0.5))
        Assert.Equal("壹亿零贰佰万元整", ChineseFunctions.CUMoney(102000000))
    End Sub

End Class
