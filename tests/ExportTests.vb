''' <summary>
''' Each job of sys_ExportExcel on a copy of a template in a folder of its own, read back through
''' wSheets from the Excel stand-in.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh folder, so no files are shared between tests; Dispose
    ''' removes it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' These two strings are the NumberFormat that Double and DateTime cells later receive, as the
    ''' DataRow and DataTable tests check.
    ''' </summary>
    Private ReadOnly Export As New sys_ExportExcel.sys_ExportExcel("#,##0.00", "dd/MM/yyyy")
    Private oExcel As Excel.Application
    Private wBook As Excel.Workbook
    Private wSheets As Excel.Sheets

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Workbooks.Open here only checks that the file exists, so any text works; the
        ' stamped-copy test compares this text with the copy's.
        File.WriteAllText(Folder & "\Mau.xls", "template")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Copies Mau.xls to a stamped BaoCao&lt;digits&gt;.xls in the same folder and fills the three
    ''' references every export call takes.
    ''' </summary>
    Private Sub Open(Optional ByVal SheetNo As Integer = 1)
        Export.CreateTemplate(Folder & "\BaoCao.xls", Folder & "\Mau.xls", oExcel, wBook, wSheets, SheetNo)
    End Sub

    ''' <summary>
    ''' Addresses here are Excel's 1-based A1, while the export methods take 0-based row and column
    ''' numbers.
    ''' </summary>
    Private Function Cell(ByVal Address As String, Optional ByVal SheetNo As Integer = 1) As Excel.Range
        Return wSheets(SheetNo).Cells.Range(Address)
    End Function

    ''' <summary>
    ''' Column types follow the values, so a Double or DateTime reaches the export in a typed
    ''' column.
    ''' </summary>
    Private Function Row(ParamArray values() As Object) As DataRow
        Dim tb As New DataTable
        For i As Integer = 0 To values.Length - 1
            tb.Columns.Add("C" & i, values(i).GetType())
        Next
        Return tb.Rows.Add(values)
    End Function

    <Fact>
    Public Sub CreateTemplate_OpensStampedCopyBesideThePath()
        Open(SheetNo:=2)
        Assert.Matches("\\BaoCao[0-9]+\.xls$", wBook.FullName)
        Assert.Equal(Folder, Path.GetDirectoryName(Path.GetFullPath(wBook.FullName)))
        Assert.Equal("template", File.ReadAllText(wBook.FullName))
        Assert.Same(wBook, oExcel.ActiveWorkbook)
        ' Even with SheetNo 2, wSheets is the workbook's whole Worksheets collection.
        Assert.Same(wBook.Worksheets, wSheets)
    End Sub

    <Fact>
    Public Sub CreateTemplate_xml_CopyNamesItself()
        File.WriteAllText(Folder & "\MauXml.xml", "<Workbook><Link>MauXml.xml</Link></Workbook>")
        ' The copy's own file name replaces the template's name inside the XML, so no "MauXml" may
        ' remain.
        Export.CreateTemplate_xml(Folder & "\BaoXml.xml", Folder & "\MauXml.xml", oExcel, wBook, wSheets)
        Dim copyName As String = wBook.FullName.Split("\"c).Last()
        Assert.Matches("^BaoXml[0-9]+\.xml$", copyName)
        Dim xml As String = File.ReadAllText(wBook.FullName)
        Assert.Contains("<Link>" & copyName & "</Link>", xml)
        Assert.DoesNotContain("MauXml", xml)
        Assert.NotNull(wSheets)
    End Sub

    <Fact>
    Public Sub CreateTemplate_EmptyPathStartsExcelOnly()
        Open()
        Dim before As Excel.Application = oExcel
        Dim sheets As Excel.Sheets = wSheets
        ' An empty path starts a new Application with no workbook, and wBook and wSheets keep the
        ' earlier copy's objects.
        Export.CreateTemplate("", Folder & "\Mau.xls", oExcel, wBook, wSheets)
        Assert.NotSame(before, oExcel)
        Assert.Null(oExcel.ActiveWorkbook)
        Assert.Same(before.ActiveWorkbook, wBook)
        Assert.Same(sheets, wSheets)
    End Sub

    <Fact>
    Public Sub CreateTemplateAndDestroy_LeaveAnotherExcelRunning()
        ' A copy of sleep named EXCEL runs for 30 seconds, so the test can check that neither
        ' CreateTemplate nor CreateTemplate_Destroy ends a process by that name.
        File.Copy("/bin/sleep", Folder & "/EXCEL")
        Using other As Process = Process.Start(Folder & "/EXCEL", "30")
            Try
                Open()
                ' False means the process is still running 300 ms later.
                Assert.False(other.WaitForExit(300))
                Export.CreateTemplate_Destroy(oExcel, wBook, wSheets)
                Assert.False(other.WaitForExit(300))
            Finally
                ' Killing it keeps a 30-second process from outliving the test.
                If Not other.HasExited Then other.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub InsertRowAndInsertCol_OpenBlankRowsAndColumns()
        Open()
        Cell("A5").Value = "row5"
        Cell("A4").Value = "row4"
        ' Inserts three rows before 0-based row 4 (Excel row 5): A4 stays, "row5" moves from A5 to
        ' A8, and A5:A7 are blank.
        Export.InsertRow(oExcel, wBook, wSheets, 4, 3)
        Assert.Equal("row4", Cell("A4").Value)
        Assert.Null(Cell("A5").Value)
        Assert.Null(Cell("A7").Value)
        Assert.Equal("row5", Cell("A8").Value)
        ' Two columns are inserted before column A, so "row5" moves from A8 to C8.
        Export.InsertCol(oExcel, wBook, wSheets, 0, 2)
        Assert.Null(Cell("A8").Value)
        Assert.Equal("row5", Cell("C8").Value)
    End Sub

    <Fact>
    Public Sub DeleteRowAndDeleteCol_RemoveContiguousBlocks()
        Open()
        For r As Integer = 4 To 9
            Cell("A" & r).Value = "r" & r
        Next
        ' Removes Excel rows 5 to 7 (r5, r6, r7), and r8 moves up from A8 to A5.
        Export.DeleteRow(oExcel, wBook, wSheets, 4, 3)
        Assert.Equal("r4", Cell("A4").Value)
        Assert.Equal("r8", Cell("A5").Value)
        Assert.Equal("r9", Cell("A6").Value)
        Cell("E1").Value = "e"
        ' Removes columns B:D, so E1 moves to B1 and column A is untouched.
        Export.DeleteCol(oExcel, wBook, wSheets, 1, 3)
        Assert.Equal("r8", Cell("A5").Value)
        Assert.Equal("e", Cell("B1").Value)
    End Sub

    <Fact>
    Public Sub CreateTemplate_Destroy_ClearsReferencesAfterTheLastShowResultFalse()
        Open()
        Export.XuatDuLieu(oExcel, wBook, wSheets, "x", 0, 0, ShowResult:=True)
        Export.SetFormulas(oExcel, wBook, wSheets, 1, 0, "=A1", ShowResult:=False)
        ' After the last export call ran with ShowResult False, Destroy sets all three ByRef
        ' references to Nothing.
        Export.CreateTemplate_Destroy(oExcel, wBook, wSheets)
        Assert.Null(oExcel)
        Assert.Null(wBook)
        Assert.Null(wSheets)
    End Sub

    <Fact>
    Public Sub XuatDuLieu_String_WritesStyledCellPastZ()
        Open()
        ' Row 2 and column 27 are AB3, the 28th column and past Z. isCenter is read back as
        ' alignment 3. The test expects the first and last bytes of &HFF0000 to come back swapped,
        ' as 255.
        Export.XuatDuLieu(oExcel, wBook, wSheets, "Tieu de", 2, 27, fBold:=True, fSize:=14, TextAlign:=sys_ExportExcel.sys_ExportExcel.isTextAlign.isCenter, fontColor:=&HFF0000, ShowResult:=False)
        Dim c As Excel.Range = Cell("AB3")
        Assert.Equal("Tieu de", c.Value)
        Assert.Equal(True, c.Font.Bold)
        Assert.Equal(False, c.Font.Italic)
        Assert.Equal(14, c.Font.Size)
        Assert.Equal(3, c.HorizontalAlignment)
        Assert.Equal(255, c.Font.Color)
        ' With ShowResult False, Excel is not shown.
        Assert.False(oExcel.Visible)
    End Sub

    <Fact>
    Public Sub XuatDuLieu_DataRow_FormatsNumbersAndDates()
        Open()
        Dim day As New DateTime(2026, 3, 4)
        ' Row 1 is Excel row 2. A String column keeps General, the Double gets "#,##0.00" and the
        ' DateTime gets "dd/MM/yyyy", all from the constructor.
        Export.XuatDuLieu(oExcel, wBook, wSheets, Row("Ten", 1234.5, day), 1, 0, fItalic:=True)
        Assert.Equal("Ten", Cell("A2").Value)
        ' Values are compared with ToString in the current culture, so the expected text follows
        ' the machine's settings.
        Assert.Equal(1234.5.ToString, Cell("B2").Value)
        Assert.Equal(day.ToString, Cell("C2").Value)
        Assert.Equal("General", Cell("A2").NumberFormat)
        Assert.Equal("#,##0.00", Cell("B2").NumberFormat)
        Assert.Equal("dd/MM/yyyy", Cell("C2").NumberFormat)
        Assert.Equal(True, Cell("C2").Font.Italic)
    End Sub

    <Fact>
    Public Sub XuatDuLieu_DataTable_FormatsEveryRow()
        Open()
        Dim tb As New DataTable
        tb.Columns.Add("So", GetType(Double))
        tb.Columns.Add("Ngay", GetType(DateTime))
        For i As Integer = 1 To 3
            tb.Rows.Add(i * 1.5, New DateTime(2026, 1, i))
        Next
        ' Starting at 0-based row 4, column 1, the three rows fill B5:C7 with no header row, and
        ' B8 stays empty.
        Export.XuatDuLieu(oExcel, wBook, wSheets, tb, 4, 1, fBold:=True)
        For r As Integer = 5 To 7
            Assert.Equal(((r - 4) * 1.5).ToString, Cell("B" & r).Value)
            Assert.Equal("#,##0.00", Cell("B" & r).NumberFormat)
            Assert.Equal("dd/MM/yyyy", Cell("C" & r).NumberFormat)
            Assert.Equal(True, Cell("C" & r).Font.Bold)
        Next
        Assert.Null(Cell("B8").Value)
    End Sub

    <Fact>
    Public Sub XuatDuLieu_BoQuaCongThuc_LeavesFormulaCells()
        Open()
        Cell("B1").Formula = "=A1*2"
        ' B1 holds a formula, so its value "y" is skipped there and the formula survives, while A1
        ' and C1 are written.
        Export.XuatDuLieu_BoQuaCongThuc(oExcel, wBook, wSheets, Row("x", "y", "z"), 0, 0)
        Assert.Equal("x", Cell("A1").Value)
        Assert.Equal("=A1*2", Cell("B1").Formula)
        Assert.Equal("z", Cell("C1").Value)
    End Sub

    <Fact>
    Public Sub XuatDuLieu_CopyCongThuc_CopiesFormulaFromAbove()
        Open()
        Cell("A1").Formula = "=SUM(B1:C1)"
        Export.XuatDuLieu_CopyCongThuc(oExcel, wBook, wSheets, Row("x", "y"), 1, 0)
        ' A2 gets A1's formula copied down one row with its references moved to row 2, and B2 gets
        ' its value.
        Assert.Equal("=SUM(B2:C2)", Cell("A2").Formula)
        Assert.Equal("y", Cell("B2").Value)
    End Sub

    <Fact>
    Public Sub CopyValue_PastesValuesFormatsAndFormulas()
        Open()
        Cell("A1").Value = "v"
        Cell("A1").Font.Bold = True
        Cell("A1").NumberFormat = "0.00"
        Cell("A2").Formula = "=A1"
        Cell("C6").Value = "old"
        ' Copies A1:A2 onto C5:C6, carrying value, bold, number format and formula; the formula
        ' replaces "old" in C6.
        Export.CopyValue(oExcel, wBook, wSheets, 0, 0, 1, 0, 4, 2, 5, 2)
        Assert.Equal("v", Cell("C5").Value)
        Assert.Equal(True, Cell("C5").Font.Bold)
        Assert.Equal("0.00", Cell("C5").NumberFormat)
        Assert.Equal("=A1", Cell("C6").Formula)
        Assert.Equal(Excel.XlCutCopyMode.xlCopy, oExcel.CutCopyMode)
    End Sub

    <Fact>
    Public Sub SetGetAndCopyFormulas()
        Open()
        Export.SetFormulas(oExcel, wBook, wSheets, 0, 0, "=B1+C1", fBold:=True)
        ' "5" has no leading "=", so B1 holds a constant, and GetFormulas returns "" for it.
        Export.SetFormulas(oExcel, wBook, wSheets, 0, 1, "5")
        Assert.Equal("=B1+C1", Export.GetFormulas(oExcel, wBook, wSheets, 0, 0))
        Assert.Equal(True, Cell("A1").Font.Bold)
        Assert.Equal("", Export.GetFormulas(oExcel, wBook, wSheets, 0, 1))
        ' Moving the formula from A1 to D4 shifts it three rows and three columns, so B1+C1
        ' becomes E4+F4.
        Export.CopyFormulas(oExcel, wBook, wSheets, 0, 0, 3, 3)
        Assert.Equal("=E4+F4", Cell("D4").Formula)
    End Sub

    <Fact>
    Public Sub FormatColRowCellAndCells()
        Open()
        ' Rows 1 to 2 of column A are Excel A2:A3, so A4 keeps General.
        Export.FormatCol(oExcel, wBook, wSheets, 0, 1, 2, "0%", fBold:=True)
        ' Columns 1 to 2 of 0-based row 5 are B6:C6.
        Export.FormatRow(oExcel, wBook, wSheets, 5, 1, 2, "0.0", fItalic:=True)
        Export.FormatCell(oExcel, wBook, wSheets, 7, 7, "@", fSize:=12)
        ' Merges A10:D10 and right-aligns it as 4; E10 stays unmerged.
        Export.FormatCells(oExcel, wBook, wSheets, 9, 0, 9, 3, "General", MergeCell:=True, TextAlign:=sys_ExportExcel.sys_ExportExcel.isTextAlign.isRight)
        Assert.Equal("0%", Cell("A3").NumberFormat)
        Assert.Equal(True, Cell("A2").Font.Bold)
        Assert.Equal("General", Cell("A4").NumberFormat)
        Assert.Equal("0.0", Cell("C6").NumberFormat)
        Assert.Equal(True, Cell("B6").Font.Italic)
        Assert.Equal("@", Cell("H8").NumberFormat)
        Assert.Equal(12, Cell("H8").Font.Size)
        Assert.Equal(True, Cell("A10:D10").MergeCells)
        Assert.Equal(4, Cell("D10").HorizontalAlignment)
        Assert.Equal(False, Cell("E10").MergeCells)
    End Sub

    <Fact>
    Public Sub DeleteFileExcel_RemovesTheCopyOnlyWhenAsked()
        Open()
        ' With no argument the copy stays; True deletes it but leaves the template.
        Export.DeleteFileExcel()
        Assert.True(File.Exists(wBook.FullName))
        Export.DeleteFileExcel(True)
        Assert.False(File.Exists(wBook.FullName))
        Assert.True(File.Exists(Folder & "\Mau.xls"))
    End Sub

    <Fact>
    Public Sub DeleteAllFileExcel_RemovesTheFoldersXlsFiles()
        File.WriteAllText(Folder & "\Khac.txt", "")
        ' Mau.xls is removed while Khac.txt stays.
        Export.DeleteAllFileExcel(Folder)
        Assert.False(File.Exists(Folder & "\Mau.xls"))
        Assert.True(File.Exists(Folder & "\Khac.txt"))
    End Sub
End Class
