''' <summary>
''' Fills Excel workbooks through COM automation and reads .xls sheets back through the Jet OLE DB
''' provider. CreateTemplate or CreateTemplate_xml copies a template to a timestamped file, starts
''' an Excel instance and hands back the application, workbook and sheets by reference. The data,
''' formatting, row and column methods then take those objects and a sheet number.
''' CreateTemplate_Destroy closes Excel and opens the file if the last ShowResult was True. Cell
''' methods take 0-based rows and columns and turn them into A1 addresses through the letter table
''' Arr. Instance fields hold the started Excel process, the copy's path for DeleteFileExcel, the
''' last ShowResult, and scratch positions that every call reuses.
''' </summary>
Public Class sys_ExportExcel

    'Export theo cách Đưa dữ liệu vào Template
    Public Sub CreateTemplate(ByVal strFileLocation As String, ByVal strTemplateLocation As String, ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, Optional ByVal SheetNo As Integer = 1)
        Try
            Dim wBooks As Excel.Workbooks

            'Kill Process at Server by name "Excel.exe", only the one this object started before
            Dim RunningExcel() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("EXCEL")
            ' ExcelProcess is Nothing on the first call on an instance and after
            ' CreateTemplate_Destroy, so then no process is ended. Otherwise the instance left
            ' running by an earlier create call that was never destroyed is ended before a new one
            ' starts.
            For Each RunningProcess As System.Diagnostics.Process In RunningExcel
                If Not ExcelProcess Is Nothing AndAlso RunningProcess.Id = ExcelProcess.Id Then
                    RunningProcess.Kill()
                End If
            Next

            ' CreateObject starts a new Excel instance through COM. The process list taken just
            ' before lets the next line find the new EXCEL process; if no process appears new,
            ' ExcelProcess stays Nothing and no later call can end it.
            oExcel = CreateObject("Excel.Application")
            ' The Excel process that was not running before is the one just started.
            ExcelProcess = System.Diagnostics.Process.GetProcessesByName("EXCEL").FirstOrDefault(Function(p) Not RunningExcel.Any(Function(o) o.Id = p.Id))

            ' With either path empty, Excel is still started, but no file is copied or opened, so
            ' the ByRef workbook and sheet arguments and strPathExcel keep whatever they held.
            If strTemplateLocation.Length <> 0 AndAlso strFileLocation.Length <> 0 Then
                Dim path() As String = strFileLocation.Split("\")
                Dim FileName As String = path(path.Length - 1)
                Dim arrName() As String = FileName.Split(".")
                ' The parts are joined without zero padding, so month 3, day 5, hour 9, minute 7
                ' and second 2 add the digits 35972 after the year. Each part comes from a
                ' separate read of DateTime.Now.
                Dim strTime As String = DateTime.Now.Year.ToString + DateTime.Now.Month.ToString + DateTime.Now.Day.ToString + DateTime.Now.Hour.ToString + DateTime.Now.Minute.ToString + DateTime.Now.Second.ToString
                ' Only the text before the first dot and the text between the first and second
                ' dots are kept, so "Report.xls" becomes "Report" + strTime + ".xls". A name with
                ' no dot makes arrName(1) throw IndexOutOfRangeException.
                Dim FileNameNew As String = arrName(0) + strTime + "." + arrName(1)
                strFileLocation = strFileLocation.Replace(FileName, FileNameNew)
                ' strPathExcel records the timestamped copy so DeleteFileExcel can remove it
                ' later. It is set before the copy, so it holds the new path even if File.Copy
                ' then fails.
                strPathExcel = strFileLocation

                ' The template is copied over any file of that name, because overwrite is True,
                ' and Excel then works only on the copy, so the template is never changed.
                System.IO.File.Copy(strTemplateLocation, strFileLocation, True)
                wBooks = oExcel.Workbooks
                wBooks.Open(strFileLocation)
                ' A fresh instance made by CreateObject has no workbook open, so the first
                ' workbook is the one just opened.
                wBook = wBooks(1)
                wSheets = wBook.Worksheets
                ' wSheet and wCells are set for the chosen sheet, but every later cell method sets
                ' them again from its own SheetNo argument.
                wSheet = wSheets(SheetNo)
                wCells = wSheet.Cells
            End If
        Catch ex As Exception
            ' Errors are rethrown to the caller. A failure after ExcelProcess is set leaves the
            ' new Excel instance running but tracked, so the next create or destroy call can end
            ' it.
            Throw ex
        End Try
    End Sub

    'Export theo cách thay đổi Thuộc tính Template
    Public Sub CreateTemplate_xml(ByVal strFileLocation As String, ByVal strTemplateLocation As String, ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, Optional ByVal SheetNo As Integer = 1)
        ' Starts Excel in the same way as CreateTemplate, but the copy is treated as an XML file
        ' and edited before Excel opens it. The timestamp here is placed before the first dot of
        ' the full path, not of the file name.
        Try
            Dim wBooks As Excel.Workbooks

            'Kill Process at Server by name "Excel.exe", only the one this object started before
            Dim RunningExcel() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("EXCEL")
            For Each RunningProcess As System.Diagnostics.Process In RunningExcel
                If Not ExcelProcess Is Nothing AndAlso RunningProcess.Id = ExcelProcess.Id Then
                    RunningProcess.Kill()
                End If
            Next

            oExcel = CreateObject("Excel.Application")
            ' The Excel process that was not running before is the one just started.
            ExcelProcess = System.Diagnostics.Process.GetProcessesByName("EXCEL").FirstOrDefault(Function(p) Not RunningExcel.Any(Function(o) o.Id = p.Id))

            If strTemplateLocation.Length <> 0 AndAlso strFileLocation.Length <> 0 Then
                ' Only the first two dot-separated parts are used, so "C:\out\Report.xml" gives
                ' "C:\out\Report" and "xml", and the new path is "C:\out\Report" + strTime +
                ' ".xml".
                Dim path() As String = strFileLocation.Split(".")

                Dim strTime As String = DateTime.Now.Year.ToString + DateTime.Now.Month.ToString + DateTime.Now.Day.ToString + DateTime.Now.Hour.ToString + DateTime.Now.Minute.ToString + DateTime.Now.Second.ToString
                strFileLocation = path(0) + strTime + "." + path(1)

                strPathExcel = strFileLocation

                Dim arrFilePath() As String = strFileLocation.Split("\")
                ' The bare file names of the copy and the template are taken so that mentions of
                ' the template's own name inside its XML can be rewritten to the copy's name
                ' below.
                Dim FileName As String = arrFilePath(arrFilePath.Length - 1)

                Dim arrTemplatePath() As String = strTemplateLocation.Split("\")
                Dim FileNameTemplate As String = arrTemplatePath(arrTemplatePath.Length - 1)


                ' The copy is made first and then edited in place, so the template file itself
                ' stays as it is.
                System.IO.File.Copy(strTemplateLocation, strFileLocation, True)
                Dim fileXML As New Xml.XmlDocument
                ' With no resolver, Load does not fetch external resources, such as DTDs, that the
                ' file refers to.
                fileXML.XmlResolver = Nothing
                fileXML.Load(strFileLocation)
                ' Every occurrence of the template's file name anywhere in the document text is
                ' replaced, so a "Template.xml" inside the content becomes the timestamped name.
                ' The file must be well-formed XML, or Load throws before Excel is involved.
                fileXML.InnerXml = fileXML.InnerXml.Replace(FileNameTemplate, FileName)
                fileXML.Save(strFileLocation)


                ' Unlike CreateTemplate, this path does not set wSheet or wCells; the cell methods
                ' set them from their own SheetNo.
                wBooks = oExcel.Workbooks
                wBooks.Open(strFileLocation)
                wBook = wBooks(1)
                wSheets = wBook.Worksheets

            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Returns the text after the last backslash, or the whole string when it has no backslash. An
    ''' empty string throws an exception with the message shown.
    ''' </summary>
    Private Function GetfileName(ByVal str As String) As String
        Try
            If str.Length = 0 Then
                Throw New Exception("Đường dẫn file không hợp lệ !")
            Else
                Dim arrPath() As String = str.Split("\")
                If arrPath.Length = 1 Then
                    Return arrPath(0)
                Else
                    Return arrPath(arrPath.Length - 1)
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Ends the session that a create call began. Call it after the data and format calls, because
    ''' it closes the workbook and quits Excel.
    ''' </summary>
    Public Sub CreateTemplate_Destroy(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets)
        Dim pathfile As String
        ' A failure in this block is rethrown, and the caller's references stay set if an
        ' earlier step throws.
        Try
            ' The path is read while the workbook is still active, since nothing is active after
            ' Close. If the create call opened no file, ActiveWorkbook is Nothing and reading
            ' FullName throws.
            pathfile = oExcel.ActiveWorkbook.FullName 'Xac dinh vi tri file Excel
            ' The workbook is closed without saving and Excel quits; the Excel process that
            ' CreateTemplate started, if it is still running, is then ended.
            wBook.Close(False)
            oExcel.Quit()
            ' HasExited skips the Kill when Quit has already ended the process.
            If Not ExcelProcess Is Nothing AndAlso Not ExcelProcess.HasExited Then
                ExcelProcess.Kill()
            End If
            ' Clearing the field keeps the next CreateTemplate from matching an old process id,
            ' which the system may have given to an unrelated Excel.
            ExcelProcess = Nothing
            ' isShowResult holds the ShowResult of the last call that takes one.
            If isShowResult Then
                ' Process.Start with a file path opens the file in the program the shell links to
                ' its extension. The workbook was closed with False just above, so what opens is
                ' the file as it is on disk.
                System.Diagnostics.Process.Start(pathfile)   'Mo file Excel
            End If

            oExcel = Nothing

            wBook = Nothing

            wSheets = Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Process of the Excel instance started by the most recent create call. It is ended by the
    ''' next create call or by CreateTemplate_Destroy, which sets it back to Nothing.
    ''' </summary>
    Private ExcelProcess As System.Diagnostics.Process
    ''' <summary>
    ''' Only CreateTemplate_Destroy reads this. It starts False, so a destroy with no earlier cell
    ''' call never opens the file.
    ''' </summary>
    Private isShowResult As Boolean = False
    ''' <summary>
    ''' Path of the timestamped copy made by the last create call that got both paths; empty until
    ''' then.
    ''' </summary>
    Private strPathExcel As String = ""
    ''' <summary>
    ''' Scratch sheet and cell range. Each cell method sets them again at its start from its
    ''' SheetNo, so all calls on one instance share them.
    ''' </summary>
    Dim wSheet As Excel.Worksheet
    Dim wCells As Excel.Range


    ''' <summary>
    ''' BeginRow is 0-based, and each pass inserts a blank row at the 1-based row i, pushing later
    ''' rows down. With BeginRow 4 and num 2, rows are inserted at 5 and then 6, which leaves
    ''' 1-based rows 5 and 6 blank and moves the old row 5 to row 7. A num of 0 or less inserts
    ''' nothing.
    ''' </summary>
    Public Sub InsertRow(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginRow As Integer, ByVal num As Integer, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            For i As Integer = BeginRow + 1 To num + BeginRow
                wCells.Rows(i).insert()
            Next
        Catch ex As Exception
            ' Unlike the data and format methods, the row and column methods show the error in a
            ' message box and return normally instead of rethrowing.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub DeleteRow(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginRow As Integer, ByVal num As Integer, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            For i As Integer = BeginRow + 1 To num + BeginRow
                ' The same row, BeginRow + 1, is deleted num times, and each delete pulls the next
                ' row up. So BeginRow 4 with num 3 removes the original 1-based rows 5, 6 and 7.
                ' Here i only counts the passes.
                wCells.Rows(BeginRow + 1).Delete()
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub InsertCol(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginCol As Integer, ByVal num As Integer, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            ' Works like InsertRow with 1-based column indexes, so BeginCol 0 with num 2 inserts
            ' blank columns at A and B and moves the old column A to C.
            For i As Integer = BeginCol + 1 To num + BeginCol
                wCells.Columns(i).insert()
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub DeleteCol(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginCol As Integer, ByVal num As Integer, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            For i As Integer = BeginCol + 1 To num + BeginCol
                ' Column BeginCol + 1 is deleted num times, so BeginCol 1 with num 2 removes the
                ' original columns B and C.
                wCells.Columns(BeginCol + 1).Delete()
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one string to the 0-based cell (BeginRow, BeginCol); for example, BeginRow 0 and
    ''' BeginCol 27 address AB1. Formatting is applied only when it differs from the defaults, so
    ''' fBold False or fSize 10 leaves a template's existing bold or size in place.
    ''' </summary>
    Public Sub XuatDuLieu(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, ByVal str As String, ByVal BeginRow As Integer, ByVal BeginCol As Integer, Optional ByVal EndRow As Integer = -1, Optional ByVal EndCol As Integer = -1, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 0, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells

            ' Turns a 0-based column into letters. Below 26 there is one letter (0 is A, 25 is Z).
            ' From 26 up, the quotient picks the first letter and the remainder the second, so 26
            ' is AA, 51 is AZ and 52 is BA. Column 701 (ZZ) is the last one reachable; 702 or
            ' more, or any negative column, indexes Arr out of range and throws.
            If BeginCol \ 26 > 0 Then
                PosColStart = Arr(BeginCol \ 26 - 1)
                PosColStart = PosColStart & Arr(BeginCol Mod 26)
            Else : PosColStart = Arr(BeginCol Mod 26)
            End If
            ' Adding 1 turns the 0-based row into Excel's 1-based row number. The same address is
            ' rebuilt for each property below.
            wCells.Range(PosColStart & (BeginRow + 1).ToString).Value = str
            If fBold Then
                wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Bold = fBold
            End If
            If fItalic Then
                wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Italic = fItalic
            End If
            If fSize <> 10 Then
                wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Size = fSize
            End If
            ' The isTextAlign number is passed straight to HorizontalAlignment. isDefault (1) is
            ' skipped here, so the template's alignment stays.
            If Not TextAlign = isTextAlign.isDefault Then
                wCells.Range(PosColStart & (BeginRow + 1).ToString).HorizontalAlignment = TextAlign
            End If
            ' fontColor is read as a .NET ARGB integer and rebuilt with RGB, which puts red in the
            ' low byte as Excel expects. For example, &HFF0000 (red in .NET) gives R 255, G 0, B 0
            ' and an RGB value of 255. The alpha byte is dropped, and 0 means the colour is left
            ' alone.
            If Not fontColor = 0 Then
                iMau = Color.FromArgb(fontColor)
                wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Color = RGB(iMau.R, iMau.G, iMau.B)
            End If

            ' ShowResult shows or hides Excel at once and is also kept for CreateTemplate_Destroy,
            ' so the last such call before the destroy decides whether the file is opened.
            isShowResult = ShowResult
            oExcel.Visible = ShowResult

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Hold the 0-based sheet position of the cell being written. The DataTable and DataRow writers
    ''' reset them from BeginRow and BeginCol on each call.
    ''' </summary>
    Private ViTriRow As Integer
    Private ViTriCol As Integer
    ''' <summary>
    ''' The loop counters and the current row's item array are fields, so every writer on the
    ''' instance shares them.
    ''' </summary>
    Dim iRow, iCol As Integer
    Dim ary() As Object
    Dim PosColStart As String
    Dim iMau As Color
    ''' <summary>
    ''' Arr holds A to Z at indexes 0 to 25, and every column-to-letter conversion in the class uses
    ''' it.
    ''' </summary>
    Dim strCol As String = "A,B,C,D,E,F,G,H,I,J,K,L,M,N,O,P,Q,R,S,T,U,V,W,X,Y,Z"
    Dim Arr() As String = Split(strCol, ",")
    ''' <summary>
    ''' isFormat turns on number and date formats in the DataTable and DataRow writers. It is False
    ''' unless the three-argument constructor is used. FormatNumber and FormatDate are the Excel
    ''' format codes applied when it is on.
    ''' </summary>
    Dim isFormat As Boolean = False
    Dim FormatNumber As String = "#,##0.####"
    Dim FormatDate As String = "dd/MM/yyyy"

    ''' <summary>
    ''' The values are passed as numbers to Excel's HorizontalAlignment, and isDefault is 1.
    ''' </summary>
    Public Enum isTextAlign
        isDefault = 1
        isLeft = 2
        isCenter = 3
        isRight = 4
    End Enum
    ''' <summary>
    ''' Leaves isFormat False, so the writers set no number or date format.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Sets the two format codes and turns formatting on unless _isFormat is passed as False.
    ''' </summary>
    Public Sub New(ByVal _FormatNumber As String, ByVal _FormatDate As String, Optional ByVal _isFormat As Boolean = True)
        isFormat = _isFormat
        FormatNumber = _FormatNumber
        FormatDate = _FormatDate
    End Sub

    ''' <summary>
    ''' Writes each DataRow across consecutive columns, and each next DataRow one sheet row lower.
    ''' With BeginRow 3, BeginCol 1 and a table of 2 rows by 3 columns, the values fill B4:D5. An
    ''' empty table writes nothing but still applies ShowResult.
    ''' </summary>
    Public Sub XuatDuLieu(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, ByVal tb As DataTable, ByVal BeginRow As Integer, ByVal BeginCol As Integer, Optional ByVal EndRow As Integer = -1, Optional ByVal EndCol As Integer = -1, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 0, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            ViTriRow = BeginRow
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            For iRow = 0 To tb.Rows.Count - 1
                Dim dr As DataRow = tb.Rows(iRow)
                ary = dr.ItemArray
                ' ViTriCol goes back to BeginCol for each row, so every row starts in the same
                ' column.
                ViTriCol = BeginCol
                For iCol = 0 To UBound(ary)
                    If ViTriCol \ 26 > 0 Then
                        PosColStart = Arr(ViTriCol \ 26 - 1)
                        PosColStart = PosColStart & Arr(ViTriCol Mod 26)
                    Else : PosColStart = Arr(ViTriCol Mod 26)
                    End If

                    If isFormat Then
                        ' The runtime type of each item chooses the format: Double, Int16, Int32
                        ' and Int64 get FormatNumber, and DateTime gets FormatDate. Other types,
                        ' including Decimal, Single and DBNull for empty fields, get no format.
                        ' The format is set before the value is written.
                        If ary(iCol).GetType().ToString.ToLower() = "system.double" Or ary(iCol).GetType().ToString.ToLower() = "system.int32" Or ary(iCol).GetType().ToString.ToLower() = "system.integer" Or ary(iCol).GetType().ToString.ToLower() = "system.int16" Or ary(iCol).GetType().ToString.ToLower() = "system.int64" Then
                            wCells.Range(PosColStart & (ViTriRow + 1).ToString).NumberFormat = FormatNumber
                        ElseIf ary(iCol).GetType().ToString.ToLower() = "system.datetime" Then
                            wCells.Range(PosColStart & (ViTriRow + 1).ToString).NumberFormat = FormatDate
                        End If
                    End If

                    ' Every item is written as its ToString text, so DBNull becomes an empty
                    ' string and a DateTime is rendered in the current culture before Excel reads
                    ' the text.
                    wCells.Range(PosColStart & (ViTriRow + 1).ToString).Value = ary(iCol).ToString

                    ' Each cell gets the same formatting as the single-string overload, applied
                    ' only where it differs from the defaults.
                    If fBold Then
                        wCells.Range(PosColStart & (ViTriRow + 1).ToString).Font.Bold = fBold
                    End If
                    If fItalic Then
                        wCells.Range(PosColStart & (ViTriRow + 1).ToString).Font.Italic = fItalic
                    End If
                    If fSize <> 10 Then
                        wCells.Range(PosColStart & (ViTriRow + 1).ToString).Font.Size = fSize
                    End If
                    If Not TextAlign = isTextAlign.isDefault Then
                        wCells.Range(PosColStart & (ViTriRow + 1).ToString).HorizontalAlignment = TextAlign
                    End If
                    If Not fontColor = 0 Then
                        iMau = Color.FromArgb(fontColor)
                        wCells.Range(PosColStart & (ViTriRow + 1).ToString).Font.Color = RGB(iMau.R, iMau.G, iMau.B)
                    End If

                    ViTriCol += 1
                Next

                ViTriRow += 1
            Next
            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Writes one DataRow across a single sheet row, starting at the 0-based cell (BeginRow,
    ''' BeginCol). ViTriRow stays at BeginRow, so the BeginRow addresses used for formatting are the
    ''' same cells that receive the values.
    ''' </summary>
    Public Sub XuatDuLieu(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, ByVal dr As DataRow, ByVal BeginRow As Integer, ByVal BeginCol As Integer, Optional ByVal EndRow As Integer = -1, Optional ByVal EndCol As Integer = -1, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 0, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            ViTriRow = BeginRow
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            ary = dr.ItemArray
            ViTriCol = BeginCol
            For iCol = 0 To UBound(ary)
                If ViTriCol \ 26 > 0 Then
                    PosColStart = Arr(ViTriCol \ 26 - 1)
                    PosColStart = PosColStart & Arr(ViTriCol Mod 26)
                Else : PosColStart = Arr(ViTriCol Mod 26)
                End If

                If isFormat Then
                    If ary(iCol).GetType().ToString.ToLower() = "system.double" Or ary(iCol).GetType().ToString.ToLower() = "system.int32" Or ary(iCol).GetType().ToString.ToLower() = "system.integer" Or ary(iCol).GetType().ToString.ToLower() = "system.int16" Or ary(iCol).GetType().ToString.ToLower() = "system.int64" Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).NumberFormat = FormatNumber
                    ElseIf ary(iCol).GetType().ToString.ToLower() = "system.datetime" Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).NumberFormat = FormatDate
                    End If
                End If


                wCells.Range(PosColStart & (ViTriRow + 1).ToString).Value = ary(iCol).ToString


                If fBold Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Bold = fBold
                End If
                If fItalic Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Italic = fItalic
                End If
                If fSize <> 10 Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Size = fSize
                End If
                If Not TextAlign = isTextAlign.isDefault Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).HorizontalAlignment = TextAlign
                End If
                If Not fontColor = 0 Then
                    iMau = Color.FromArgb(fontColor)
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Color = RGB(iMau.R, iMau.G, iMau.B)
                End If

                ViTriCol += 1
            Next

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Works like the DataRow writer, but a cell that already holds a formula is left untouched and
    ''' the row item meant for it is dropped, so template formulas survive. No number or date format
    ''' is applied here, whatever isFormat holds.
    ''' </summary>
    Public Sub XuatDuLieu_BoQuaCongThuc(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, ByVal dr As DataRow, ByVal BeginRow As Integer, ByVal BeginCol As Integer, Optional ByVal EndRow As Integer = -1, Optional ByVal EndCol As Integer = -1, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 0, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            ViTriRow = BeginRow
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            ary = dr.ItemArray
            ViTriCol = BeginCol
            For iCol = 0 To UBound(ary)
                If ViTriCol \ 26 > 0 Then
                    PosColStart = Arr(ViTriCol \ 26 - 1)
                    PosColStart = PosColStart & Arr(ViTriCol Mod 26)
                Else : PosColStart = Arr(ViTriCol Mod 26)
                End If

                If wCells.Range(PosColStart & (ViTriRow + 1).ToString).HasFormula = True Then
                    ' The column must advance before Continue For, because the increment at the
                    ' loop end is skipped. Without it, every remaining item would test the same
                    ' formula cell and be dropped.
                    ViTriCol += 1
                    Continue For
                Else
                    wCells.Range(PosColStart & (ViTriRow + 1).ToString).Value = ary(iCol).ToString
                End If

                If fBold Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Bold = fBold
                End If
                If fItalic Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Italic = fItalic
                End If
                If fSize <> 10 Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Size = fSize
                End If
                If Not TextAlign = isTextAlign.isDefault Then
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).HorizontalAlignment = TextAlign
                End If
                If Not fontColor = 0 Then
                    iMau = Color.FromArgb(fontColor)
                    wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Color = RGB(iMau.R, iMau.G, iMau.B)
                End If

                ViTriCol += 1
            Next

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' For each column, copies the formula of the cell above when there is one, in R1C1 form so that
    ''' its relative references move down a row; otherwise writes the row's value.
    ''' </summary>
    Public Sub XuatDuLieu_CopyCongThuc(ByRef oExcel As Excel.Application, ByRef wBook As Excel.Workbook, ByRef wSheets As Excel.Sheets, ByVal dr As DataRow, ByVal BeginRow As Integer, ByVal BeginCol As Integer, Optional ByVal EndRow As Integer = -1, Optional ByVal EndCol As Integer = -1, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 0, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            ViTriRow = BeginRow
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            ary = dr.ItemArray
            ViTriCol = BeginCol
            For iCol = 0 To UBound(ary)

                If ViTriCol \ 26 > 0 Then
                    PosColStart = Arr(ViTriCol \ 26 - 1)
                    PosColStart = PosColStart & Arr(ViTriCol Mod 26)
                Else : PosColStart = Arr(ViTriCol Mod 26)
                End If

                ' ViTriRow without the + 1 is the 1-based number of the row above the target, so
                ' BeginRow 5 writes sheet row 6 and checks row 5. With BeginRow 0, the address
                ' becomes, for example, "A0", which Excel rejects. A formula "=B5*C5" in D5 is
                ' "=RC[-2]*RC[-1]" in R1C1 form and lands in D6 as "=B6*C6".
                If wCells.Range(PosColStart & ViTriRow.ToString).HasFormula = True Then
                    wCells.Range(PosColStart & (ViTriRow + 1).ToString).FormulaR1C1 = wCells.Range(PosColStart & ViTriRow.ToString).FormulaR1C1
                Else
                    wCells.Range(PosColStart & (ViTriRow + 1).ToString).Value = ary(iCol).ToString

                    ' Formatting applies only to cells that receive a value; a cell that gets a
                    ' copied formula keeps whatever format it already had.
                    If fBold Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Bold = fBold
                    End If
                    If fItalic Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Italic = fItalic
                    End If
                    If fSize <> 10 Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Size = fSize
                    End If
                    If Not TextAlign = isTextAlign.isDefault Then
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).HorizontalAlignment = TextAlign
                    End If
                    If Not fontColor = 0 Then
                        iMau = Color.FromArgb(fontColor)
                        wCells.Range(PosColStart & (BeginRow + 1).ToString).Font.Color = RGB(iMau.R, iMau.G, iMau.B)
                    End If
                End If

                ViTriCol += 1
            Next

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies a 0-based source block through Excel's clipboard and pastes it into a 0-based target
    ''' block, so source rows 1 to 3 and columns 0 to 2 address A2:C4. Six pastes then run in order:
    ''' values, formats, all except borders, column widths, values with number formats, and formulas
    ''' last.
    ''' </summary>
    Public Sub CopyValue(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginRowSource As Integer, ByVal BeginColSource As Integer, ByVal EndRowSource As Integer, ByVal EndColSource As Integer, ByVal BeginRowTarget As Integer, ByVal BeginColTarget As Integer, ByVal EndRowTarget As Integer, ByVal EndColTarget As Integer, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells

            Dim PosColStart, PosColEndSource, PosColEndTarget As String

            If BeginColSource \ 26 > 0 Then
                PosColStart = Arr(BeginColSource \ 26 - 1)
                PosColStart = PosColStart & Arr(BeginColSource Mod 26)
            Else : PosColStart = Arr(BeginColSource Mod 26)
            End If

            If EndColSource \ 26 > 0 Then
                PosColEndSource = Arr(EndColSource \ 26 - 1)
                PosColEndSource = PosColEndSource & Arr(EndColSource Mod 26)
            Else : PosColEndSource = Arr(EndColSource Mod 26)
            End If

            '-----Coppy Source---------
            wCells.Range(PosColStart & (BeginRowSource + 1).ToString & ":" & PosColEndSource & (EndRowSource + 1).ToString).Select()
            ' Copy puts the source on Excel's clipboard, and every PasteSpecial below reads from
            ' that same copy, so nothing may be copied in between.
            wCells.Range(PosColStart & (BeginRowSource + 1).ToString & ":" & PosColEndSource & (EndRowSource + 1).ToString).Copy()



            ' PosColStart is reused for the target's first column once the source address has been
            ' used.
            If BeginColTarget \ 26 > 0 Then
                PosColStart = Arr(BeginColTarget \ 26 - 1)
                PosColStart = PosColStart & Arr(BeginColTarget Mod 26)
            Else : PosColStart = Arr(BeginColTarget Mod 26)
            End If

            If EndColTarget \ 26 > 0 Then
                PosColEndTarget = Arr(EndColTarget \ 26 - 1)
                PosColEndTarget = PosColEndTarget & Arr(EndColTarget Mod 26)
            Else : PosColEndTarget = Arr(EndColTarget Mod 26)
            End If

            '-----------------
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).Select()

            'Paste values
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            'Paste formats
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            'Paste all except borders
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteAllExceptBorders, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            'Paste column widths
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteColumnWidths, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            'Paste values and number formats
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteValuesAndNumberFormats, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            'Paste formulas
            wCells.Range(PosColStart & (BeginRowTarget + 1).ToString & ":" & PosColEndTarget & (EndRowTarget + 1).ToString).PasteSpecial(Excel.XlPasteType.xlPasteFormulas, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, System.Reflection.Missing.Value, System.Reflection.Missing.Value)

            ' CutCopyMode is set only after the last paste has read the clipboard.
            oExcel.CutCopyMode = Excel.XlCutCopyMode.xlCopy

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' value is assigned to Formula in A1 notation, so a string starting with "=", such as
    ''' "=SUM(A1:A3)", becomes a formula and anything else becomes a constant. Unlike the data
    ''' writers, every formatting property is set each time, so fBold False clears bold and
    ''' isDefault sets alignment 1.
    ''' </summary>
    Public Sub SetFormulas(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal Row As Integer, ByVal Col As Integer, ByVal value As Object, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal fontColor As Integer = 1, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            Dim PosCol As String
            If Col \ 26 > 0 Then
                PosCol = Arr(Col \ 26 - 1)
                PosCol = PosCol & Arr(Col Mod 26)
            Else : PosCol = Arr(Col Mod 26)
            End If

            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            wCells.Range(PosCol & (Row + 1).ToString).Formula = value
            wCells.Range(PosCol & (Row + 1).ToString).Font.Bold = fBold
            wCells.Range(PosCol & (Row + 1).ToString).Font.Italic = fItalic
            wCells.Range(PosCol & (Row + 1).ToString).Font.Size = fSize
            wCells.Range(PosCol & (Row + 1).ToString).HorizontalAlignment = TextAlign
            ' fontColor goes to Excel unchanged, as Excel's own number with red in the low byte,
            ' so 255 is red and the default 1 is RGB(1, 0, 0).
            wCells.Range(PosCol & (Row + 1).ToString).Font.Color = fontColor


            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Copies the formula of one cell into another in R1C1 form, so that relative references keep
    ''' their distance as in Excel's copy and paste; both positions are 0-based.
    ''' </summary>
    Public Sub CopyFormulas(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal RowFormula As Integer, ByVal ColFormula As Integer, ByVal RowForNew As Integer, ByVal ColForNew As Integer, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            Dim PosColSource, PosColTarget As String
            If ColFormula \ 26 > 0 Then
                PosColSource = Arr(ColFormula \ 26 - 1)
                PosColSource = PosColSource & Arr(ColFormula Mod 26)
            Else : PosColSource = Arr(ColFormula Mod 26)
            End If

            If ColForNew \ 26 > 0 Then
                PosColTarget = Arr(ColForNew \ 26 - 1)
                PosColTarget = PosColTarget & Arr(ColForNew Mod 26)
            Else : PosColTarget = Arr(ColForNew Mod 26)
            End If

            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells


            ' A source cell without a formula returns its constant from FormulaR1C1, so the value
            ' itself is copied. For example, source row 4, column 3 (D5) holding "=B5*C5", copied
            ' to row 9, column 3, gives "=B10*C10" in D10.
            wCells.Range(PosColTarget & (RowForNew + 1).ToString).FormulaR1C1 = wCells.Range(PosColSource & (RowFormula + 1).ToString).FormulaR1C1

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the A1 formula text of the 0-based cell, or an empty string when the cell holds a
    ''' constant or nothing.
    ''' </summary>
    Public Function GetFormulas(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal Row As Integer, ByVal Col As Integer, Optional ByVal SheetNo As Integer = 1) As String
        Try

            Dim PosCol As String
            If Col \ 26 > 0 Then
                PosCol = Arr(Col \ 26 - 1)
                PosCol = PosCol & Arr(Col Mod 26)
            Else : PosCol = Arr(Col Mod 26)
            End If

            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells

            If wCells.Range(PosCol & (Row + 1).ToString).HasFormula = True Then
                Return wCells.Range(PosCol & (Row + 1).ToString).Formula
            End If
            Return ""

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Moves the start row of an "A1:B2" style address up by one and leaves the end as it is. For
    ''' example, "B5:D20" becomes "B4:D20", "AB5:D20" becomes "AB4:D20", and the default "A2" start
    ''' becomes "A1". The start column may have one or two letters; three letters, or no ":",
    ''' throws.
    ''' </summary>
    Private Function GetLocationRangeCell(ByVal strRange As String) As String
        Try
            Dim arrRange() As String = strRange.Split(":")
            Dim str As String

            Dim locRow As Integer
            ' IsNumeric on everything after the first character decides between a one-letter and a
            ' two-letter column. "B5" leaves "5", which is numeric; "AB5" leaves "B5", which is
            ' not. A start row of 1 gives row 0.
            If IsNumeric(arrRange(0).Substring(1, arrRange(0).Length - 1)) Then
                str = arrRange(0).Substring(0, 1)
                locRow = CDbl(arrRange(0).Substring(1, arrRange(0).Length - 1)) - 1
            Else
                str = arrRange(0).Substring(0, 2)
                locRow = CDbl(arrRange(0).Substring(2, arrRange(0).Length - 2)) - 1
            End If

            ' Only the start moves, because the connection uses HDR=YES: the row just above the
            ' requested first data row is read as the column names.
            Return str + locRow.ToString + ":" + arrRange(1)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The default range reads a whole .xls sheet, 256 columns (up to IV) by 65536 rows, with its
    ''' first row as the column names.
    ''' sheetindex indexes the list from GetExcelSheetNames, in the order the schema returns it.
    ''' </summary>
    Public Function GetSheetData(ByVal excelFile As String, ByVal sheetindex As Integer, Optional ByVal RangeCell As String = "A2:IV65536") As DataSet
        Try
            Dim strRangeCell As String = GetLocationRangeCell(RangeCell)
            ' Jet reports worksheet names with a trailing "$", such as "Sheet1$", so appending the
            ' range gives a query on "[Sheet1$A1:IV65536]".
            Dim sheetName As String = GetExcelSheetNames(excelFile)(sheetindex)

            ' Jet 4.0 with Excel 8.0 reads the .xls format, and HDR=YES makes the first row of the
            ' range the column names.
            Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + excelFile + ";Extended Properties=""Excel 8.0;HDR=YES;"""
            Dim strSQL As String = "Select * from [" + sheetName + strRangeCell + "]"
            Using connect As New OleDb.OleDbConnection(strConnection)

                connect.Open()
                Dim cmd As New OleDb.OleDbCommand(strSQL, connect)
                Dim ds As New DataSet
                Dim oleda As New OleDb.OleDbDataAdapter(cmd)
                ' The filled table is named after the sheet, so it can be found in the DataSet by
                ' that name.
                oleda.Fill(ds, sheetName)
                connect.Close()
                Return ds
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as the index overload, but the caller gives the sheet name in the form
    ''' Jet expects, including the "$" of a worksheet.
    ''' </summary>
    Public Function GetSheetData(ByVal excelFile As String, ByVal sheetName As String, Optional ByVal RangeCell As String = "A2:IV65536") As DataSet
        Try
            Dim strRangeCell As String = GetLocationRangeCell(RangeCell)

            Dim strConnection As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + excelFile + ";Extended Properties=""Excel 8.0;HDR=YES;"""
            Dim strSQL As String = "Select * from [" + sheetName + strRangeCell + "]"
            Using connect As New OleDb.OleDbConnection(strConnection)

                connect.Open()
                Dim cmd As New OleDb.OleDbCommand(strSQL, connect)
                Dim ds As New DataSet
                Dim oleda As New OleDb.OleDbDataAdapter(cmd)
                oleda.Fill(ds, sheetName)
                connect.Close()
                Return ds
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Lists the tables the Jet provider reports for the workbook, which for Excel are its
    ''' worksheets and named ranges, as the raw TABLE_NAME text. Returns Nothing if the schema table
    ''' is Nothing.
    ''' </summary>
    Private Shared Function GetExcelSheetNames(ByVal excelFile As String) As String()
        Dim objConn As OleDb.OleDbConnection = Nothing
        Dim dt As DataTable = Nothing
        Try
            ' Connection String. Change the excel file to the file you
            ' will search.
            Dim connString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + excelFile + ";Extended Properties=Excel 8.0;"
            ' Create connection object by using the preceding connection string.
            objConn = New OleDb.OleDbConnection(connString)
            ' Open connection with the database.
            objConn.Open()
            ' Get the data table containg the schema guid.
            dt = objConn.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, Nothing)

            If dt Is Nothing Then
                Return Nothing
            End If

            ' The array is sized from the schema rows, so an empty schema gives an empty array.
            Dim excelSheets(dt.Rows.Count - 1) As String
            Dim i As Integer = 0

            ' Add the sheet name to the string array.
            For Each row As DataRow In dt.Rows
                excelSheets(i) = row("TABLE_NAME").ToString()
                i = i + 1
            Next
            Return excelSheets

        Catch ex As Exception
            Throw ex
        Finally
            ' Clean up.
            If Not objConn Is Nothing Then
                ' The Finally block closes the connection and disposes the schema table on every
                ' exit, including the early Nothing return and a rethrown error.
                objConn.Close()
                objConn.Dispose()
            End If
            If Not dt Is Nothing Then
                dt.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Wraps the sheet names in a one-table DataSet whose Code and Name columns both hold the raw
    ''' name, such as "Sheet1$", so either column can serve as the display text or the value.
    ''' </summary>
    Public Function GetDSSheetExcel(ByVal excelFile As String) As DataSet
        Try
            Dim drNew As DataRow
            Dim dt As New DataTable
            Dim ds As New DataSet

            dt.Columns.Add("Code", GetType(String))
            dt.Columns.Add("Name", GetType(String))

            Dim arrSheet() As String = GetExcelSheetNames(excelFile)

            For i As Integer = 0 To arrSheet.Length - 1
                drNew = dt.NewRow
                drNew("Code") = arrSheet(i)
                drNew("Name") = arrSheet(i)
                dt.Rows.Add(drNew)
            Next
            ds.Tables.Add(dt)
            Return ds
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes the timestamped copy recorded by the last create call when isDel is True; with the
    ''' default False it does nothing. CreateTemplate_Destroy should close the workbook first, since
    ''' Excel holds the open file. An empty strPathExcel makes File.Delete throw.
    ''' </summary>
    Public Sub DeleteFileExcel(Optional ByVal isDel As Boolean = False)
        Try
            If isDel Then
                System.IO.File.Delete(Me.strPathExcel)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Deletes the .xls files directly inside strFolderPath. A three-letter extension pattern in
    ''' GetFiles also matches longer extensions such as .xlsx.
    ''' </summary>
    Public Sub DeleteAllFileExcel(ByVal strFolderPath As String)
        Try
            Dim dir As New System.IO.DirectoryInfo(strFolderPath)
            Dim finfo() As System.IO.FileInfo = dir.GetFiles("*.xls")
            ' A failed delete, such as a file still open in Excel, ends the loop with no error and
            ' leaves the remaining files in place. Only failures in reading the folder reach the
            ' caller.
            Try
                For Each f As System.IO.FileInfo In finfo
                    System.IO.File.Delete(strFolderPath & "\" & f.Name)
                Next
            Catch ex As Exception

            End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Applies the number format in value, plus the font and alignment settings, to each 0-based
    ''' row from BeginRow to EndRow in one column, both ends included, one cell at a time. EndRow
    ''' below BeginRow formats nothing. Every setting is written each time, so False and 10
    ''' overwrite the template's settings.
    ''' </summary>
    Public Sub FormatCol(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal Col As Integer, ByVal BeginRow As Integer, ByVal EndRow As Integer, ByVal value As Object, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try

            Dim PosCol As String
            If Col \ 26 > 0 Then
                PosCol = Arr(Col \ 26 - 1)
                PosCol = PosCol & Arr(Col Mod 26)
            Else : PosCol = Arr(Col Mod 26)
            End If

            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells

            For ir As Integer = BeginRow To EndRow


                wCells.Range(PosCol & (ir + 1).ToString).NumberFormat = value
                wCells.Range(PosCol & (ir + 1).ToString).Font.Bold = fBold
                wCells.Range(PosCol & (ir + 1).ToString).Font.Italic = fItalic
                wCells.Range(PosCol & (ir + 1).ToString).Font.Size = fSize
                wCells.Range(PosCol & (ir + 1).ToString).HorizontalAlignment = TextAlign


            Next
            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Applies the same settings as FormatCol along one row, from BeginCol to EndCol inclusive,
    ''' converting each column to letters inside the loop.
    ''' </summary>
    Public Sub FormatRow(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal Row As Integer, ByVal BeginCol As Integer, ByVal EndCol As Integer, ByVal value As Object, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try

            Dim PosCol As String
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            For jc As Integer = BeginCol To EndCol

                If jc \ 26 > 0 Then
                    PosCol = Arr(jc \ 26 - 1)
                    PosCol = PosCol & Arr(jc Mod 26)
                Else : PosCol = Arr(jc Mod 26)
                End If

                wCells.Range(PosCol & (Row + 1).ToString).NumberFormat = value
                wCells.Range(PosCol & (Row + 1).ToString).Font.Bold = fBold
                wCells.Range(PosCol & (Row + 1).ToString).Font.Italic = fItalic
                wCells.Range(PosCol & (Row + 1).ToString).Font.Size = fSize
                wCells.Range(PosCol & (Row + 1).ToString).HorizontalAlignment = TextAlign


            Next
            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Single-cell form of FormatCol: value is an Excel number format code such as "#,##0", and
    ''' bold, italic, size and alignment are all set without conditions.
    ''' </summary>
    Public Sub FormatCell(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal Row As Integer, ByVal Col As Integer, ByVal value As Object, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            Dim PosColumn As String
            If Col \ 26 > 0 Then
                PosColumn = Arr(Col \ 26 - 1)
                PosColumn = PosColumn & Arr(Col Mod 26)
            Else : PosColumn = Arr(Col Mod 26)
            End If

            wCells.Range(PosColumn & (Row + 1).ToString).NumberFormat = value
            wCells.Range(PosColumn & (Row + 1).ToString).Font.Bold = fBold
            wCells.Range(PosColumn & (Row + 1).ToString).Font.Italic = fItalic
            wCells.Range(PosColumn & (Row + 1).ToString).Font.Size = fSize
            wCells.Range(PosColumn & (Row + 1).ToString).HorizontalAlignment = TextAlign

            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Formats a whole block through one range address per property instead of looping over cells,
    ''' so BeginRow 0, BeginCol 0, EndRow 1 and EndCol 2 address A1:C2.
    ''' </summary>
    Public Sub FormatCells(ByVal oExcel As Excel.Application, ByVal wBook As Excel.Workbook, ByVal wSheets As Excel.Sheets, ByVal BeginRow As Integer, ByVal BeginCol As Integer, ByVal EndRow As Integer, ByVal EndCol As Integer, ByVal Value As Object, Optional ByVal fBold As Boolean = False, Optional ByVal fItalic As Boolean = False, Optional ByVal fSize As Integer = 10, Optional ByVal MergeCell As Boolean = False, Optional ByVal TextAlign As isTextAlign = isTextAlign.isDefault, Optional ByVal ShowResult As Boolean = True, Optional ByVal SheetNo As Integer = 1)
        Try
            wSheet = wSheets(SheetNo)
            wCells = wSheet.Cells
            Dim PosColStart, PosColEnd As String

            If BeginCol \ 26 > 0 Then
                PosColStart = Arr(BeginCol \ 26 - 1)
                PosColStart = PosColStart & Arr(BeginCol Mod 26)
            Else : PosColStart = Arr(BeginCol Mod 26)
            End If

            If EndCol \ 26 > 0 Then
                PosColEnd = Arr(EndCol \ 26 - 1)
                PosColEnd = PosColEnd & Arr(EndCol Mod 26)
            Else : PosColEnd = Arr(EndCol Mod 26)
            End If

            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).Select()

            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).NumberFormat = Value
            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).Font.Bold = fBold
            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).Font.Italic = fItalic
            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).Font.Size = fSize

            ' Merging keeps only the upper-left cell's value. Alignment is set after the optional
            ' merge, on the same address.
            If MergeCell = True Then
                wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).Merge(System.Reflection.Missing.Value)
            End If
            wCells.Range(PosColStart & (BeginRow + 1).ToString & ":" & PosColEnd & (EndRow + 1).ToString).HorizontalAlignment = TextAlign
            isShowResult = ShowResult
            oExcel.Visible = ShowResult
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
