''' <summary>
''' Example: Example.exe template.xls book.xls fills a copy of the template beside it, then reads
''' the sheets of book.xls.
''' </summary>
Module Program
    ''' <summary>
    ''' Fills a copy of the template named by args(0) with a title and a two-row table and prints
    ''' the cells back. It then lists each sheet of the workbook named by args(1), with its columns
    ''' and rows.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim export As New sys_ExportExcel.sys_ExportExcel()
        Dim oExcel As Excel.Application = Nothing
        Dim wBook As Excel.Workbook = Nothing
        Dim wSheets As Excel.Sheets = Nothing

        ' The copy can end up with a name other than Example.xls, so its path is later printed
        ' from wBook.FullName. oExcel, wBook and wSheets are filled here by reference, and every
        ' later call takes them.
        export.CreateTemplate(IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0))) & "\Example.xls", args(0), oExcel, wBook, wSheets)
        export.XuatDuLieu(oExcel, wBook, wSheets, "Danh sach nhan vien", 0, 0, fBold:=True)
        Dim tb As New DataTable
        tb.Columns.Add("Ma", GetType(String))
        tb.Columns.Add("Luong", GetType(Double))
        tb.Rows.Add("NV1", 1500)
        tb.Rows.Add("NV2", 2500.5)
        ' Row and column are 0-based, so the table's two rows land in A2:B3, under the title in
        ' A1.
        export.XuatDuLieu(oExcel, wBook, wSheets, tb, 1, 0, ShowResult:=False)
        Console.WriteLine("Written to " & wBook.FullName & ":")
        For Each address As String In {"A1", "A2", "B2", "A3", "B3"}
            Console.WriteLine("  " & address & " = " & CStr(wSheets(1).Cells.Range(address).Value))
        Next
        export.CreateTemplate_Destroy(oExcel, wBook, wSheets)
        ' True deletes the copy; without it the file stays.
        export.DeleteFileExcel(True)

        For Each sheet As DataRow In export.GetDSSheetExcel(args(1)).Tables(0).Rows
            Dim data As DataTable = export.GetSheetData(args(1), sheet("Name").ToString).Tables(0)
            Console.WriteLine("Sheet " & data.TableName & " (" & String.Join(", ", data.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)) & "):")
            For Each row As DataRow In data.Rows
                Console.WriteLine("  " & String.Join(", ", row.ItemArray))
            Next
        Next
    End Sub
End Module
