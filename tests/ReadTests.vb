''' <summary>
''' Reading Book.xls (sheets NhanVien: Ma, Ten, Luong in A1:C4; TongHop: Nhom, Tong in B2:C6)
''' through GetDSSheetExcel and GetSheetData.
''' </summary>
Public Class ReadTests
    ''' <summary>
    ''' The path is built from the test run's base directory, so Book.xls must sit beside the test
    ''' assembly.
    ''' </summary>
    Private ReadOnly Book As String = AppDomain.CurrentDomain.BaseDirectory & "\Book.xls"
    Private ReadOnly Export As New sys_ExportExcel.sys_ExportExcel()

    <Fact>
    Public Sub ReadsSheetNamesAndRanges()
        Dim names As DataTable = Export.GetDSSheetExcel(Book).Tables(0)
        ' Both the Code and Name columns are expected to hold each sheet name with its trailing
        ' "$", in the order NhanVien then TongHop.
        Assert.Equal({"NhanVien$", "TongHop$"}, names.Rows.Cast(Of DataRow).Select(Function(r) r("Code").ToString))
        Assert.Equal({"NhanVien$", "TongHop$"}, names.Rows.Cast(Of DataRow).Select(Function(r) r("Name").ToString))

        ' Sheet index 0 reads NhanVien; with row 1 of A1:C4 taken as headers, three data rows are
        ' left.
        Dim staff As DataTable = Export.GetSheetData(Book, 0).Tables("NhanVien$")
        Assert.Equal({"Ma", "Ten", "Luong"}, staff.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(3, staff.Rows.Count)
        Assert.Equal("NV1", staff.Rows(0)("Ma"))
        Assert.Equal(2500.5, staff.Rows(1)("Luong"))

        ' Although B3:C5 starts below the B2 header row, the test still expects columns Nhom and
        ' Tong, and rows A to C.
        Dim groups As DataTable = Export.GetSheetData(Book, "TongHop$", "B3:C5").Tables("TongHop$")
        Assert.Equal({"Nhom", "Tong"}, groups.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"A", "B", "C"}, groups.Rows.Cast(Of DataRow).Select(Function(r) r("Nhom").ToString))
        Assert.Equal(30.0, groups.Rows(2)("Tong"))
    End Sub

    <Fact>
    Public Sub MissingFileOrRangeWithoutColonThrows()
        Assert.Throws(Of FileNotFoundException)(Function() Export.GetDSSheetExcel(Book & ".none"))
        Assert.Throws(Of FileNotFoundException)(Function() Export.GetSheetData(Book & ".none", "NhanVien$"))
        ' A range with no colon, such as "B3", is expected to raise IndexOutOfRangeException
        ' rather than read one cell.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Export.GetSheetData(Book, "NhanVien$", "B3"))
    End Sub
End Class
