' Stand-in for Microsoft Excel, which this machine lacks (no Excel, no COM): a plain in-memory
' workbook model under the interop namespace, holding only the members that sys_ExportExcel.vb
' calls. It does not read or save the workbook file's cells and does no calculation; formulas are
' kept as A1 text, which FormulaR1C1 reads and writes in R1C1.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlPasteType
        xlPasteAllExceptBorders = 7
        xlPasteColumnWidths = 8
        xlPasteFormats = -4122
        xlPasteFormulas = -4123
        xlPasteValues = -4163
        xlPasteValuesAndNumberFormats = 12
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlCutCopyMode
        xlCopy = 1
    End Enum

    ''' <summary>
    ''' CreateObject("Excel.Application") makes this class through its ProgId.
    ''' </summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As Workbooks
        Public Property Visible As Boolean
        ''' <summary>
        ''' The workbook last opened.
        ''' </summary>
        Public Property ActiveWorkbook As Workbook
        Public Property CutCopyMode As XlCutCopyMode

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>
        ''' The stand-in runs in the caller's process, so there is no Excel process to end.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Private ReadOnly Books As New List(Of Workbook)

        Friend Sub New(ByVal _App As Application)
            App = _App
        End Sub

        Public Function Open(ByVal Filename As String) As Workbook
            Try
                If Not IO.File.Exists(Filename) Then
                    Throw New IO.FileNotFoundException("Cannot find the workbook.", Filename)
                End If
                Dim book As New Workbook(Filename, Me)
                Books.Add(book)
                App.ActiveWorkbook = book
                Return book
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Friend Sub Remove(ByVal book As Workbook)
            Books.Remove(book)
            If App.ActiveWorkbook Is book Then App.ActiveWorkbook = Books.LastOrDefault()
        End Sub

        ''' <summary>
        ''' 1-based, in the order the workbooks were opened.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Workbook
            Get
                Return Books(Index - 1)
            End Get
        End Property
    End Class

    Public Class Workbook
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Worksheets As New Sheets
        Private ReadOnly Books As Workbooks

        Friend Sub New(ByVal _FullName As String, ByVal _Books As Workbooks)
            FullName = _FullName
            Books = _Books
        End Sub

        ''' <summary>
        ''' Takes the workbook out of the open ones. The stand-in saves no cells, so SaveChanges is
        ''' not used.
        ''' </summary>
        Public Sub Close(ByVal SaveChanges As Object)
            Books.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly SheetList As New Dictionary(Of Integer, Worksheet)

        ''' <summary>
        ''' 1-based; a sheet is there, empty, once it is asked for.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Worksheet
            Get
                If Index < 1 Then
                    Throw New ArgumentOutOfRangeException("Index")
                End If
                If Not SheetList.ContainsKey(Index) Then
                    SheetList(Index) = New Worksheet
                End If
                Return SheetList(Index)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxCol As Integer = 16384
        ''' <summary>
        ''' Each used cell's properties (Value, Formula, NumberFormat, Bold, ...) by row and column.
        ''' </summary>
        Friend Store As New Dictionary(Of Tuple(Of Integer, Integer), Dictionary(Of String, Object))

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxCol)
            End Get
        End Property

        Friend Function Cell(ByVal Row As Integer, ByVal Col As Integer) As Dictionary(Of String, Object)
            Dim key As Tuple(Of Integer, Integer) = Tuple.Create(Row, Col)
            If Not Store.ContainsKey(key) Then
                Store(key) = New Dictionary(Of String, Object)
            End If
            Return Store(key)
        End Function

        ''' <summary>
        ''' Moves the cells from the block's first row down (Down) or from its first column right
        ''' by the block's height or width, within the block's columns or rows; with Remove, the
        ''' block's cells are dropped and the cells past it move back over it.
        ''' </summary>
        Friend Sub Shift(ByVal Row1 As Integer, ByVal Col1 As Integer, ByVal Row2 As Integer, ByVal Col2 As Integer, ByVal Down As Boolean, ByVal Remove As Boolean)
            Dim moved As New Dictionary(Of Tuple(Of Integer, Integer), Dictionary(Of String, Object))
            For Each kv In Store
                Dim r As Integer = kv.Key.Item1
                Dim c As Integer = kv.Key.Item2
                If Down AndAlso c >= Col1 AndAlso c <= Col2 AndAlso r >= Row1 Then
                    If Remove AndAlso r <= Row2 Then Continue For
                    r += If(Remove, -1, 1) * (Row2 - Row1 + 1)
                ElseIf Not Down AndAlso r >= Row1 AndAlso r <= Row2 AndAlso c >= Col1 Then
                    If Remove AndAlso c <= Col2 Then Continue For
                    c += If(Remove, -1, 1) * (Col2 - Col1 + 1)
                End If
                moved(Tuple.Create(r, c)) = kv.Value
            Next
            Store = moved
        End Sub
    End Class

    ''' <summary>
    ''' A block of one sheet's cells. Setting a property sets it on every cell of the block;
    ''' reading it reads the top-left cell.
    ''' </summary>
    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Private ReadOnly Row1, Col1, Row2, Col2 As Integer
        ''' <summary>
        ''' True for the range that Columns returns: its Item counts columns, not rows.
        ''' </summary>
        Private ReadOnly ByColumns As Boolean
        ''' <summary>
        ''' The block that Copy took, one property set per cell; like the system's clipboard, it
        ''' is shared by every instance.
        ''' </summary>
        Private Shared Clipboard As Dictionary(Of String, Object)(,)

        Private Shared ReadOnly Defaults As New Dictionary(Of String, Object) From {
            {"NumberFormat", "General"}, {"Bold", False}, {"Italic", False}, {"Size", 10},
            {"Color", 0}, {"HorizontalAlignment", 1}, {"MergeCells", False}}

        Friend Sub New(ByVal _Sheet As Worksheet, ByVal _Row1 As Integer, ByVal _Col1 As Integer, ByVal _Row2 As Integer, ByVal _Col2 As Integer, Optional ByVal _ByColumns As Boolean = False)
            Sheet = _Sheet
            Row1 = _Row1
            Col1 = _Col1
            Row2 = _Row2
            Col2 = _Col2
            ByColumns = _ByColumns
        End Sub

        ''' <summary>
        ''' "B5" or "B5:D20", relative to this range's top-left cell as in Excel.
        ''' </summary>
        Public ReadOnly Property Range(ByVal Address As String) As Range
            Get
                Try
                    Dim parts() As String = Address.Split(":"c)
                    Dim r1, c1, r2, c2 As Integer
                    ParseCell(parts(0), r1, c1)
                    ParseCell(parts(parts.Length - 1), r2, c2)
                    Return New Range(Sheet, Row1 + Math.Min(r1, r2) - 1, Col1 + Math.Min(c1, c2) - 1, Row1 + Math.Max(r1, r2) - 1, Col1 + Math.Max(c1, c2) - 1)
                Catch ex As Exception
                    Throw ex
                End Try
            End Get
        End Property

        Private Shared Sub ParseCell(ByVal Address As String, ByRef Row As Integer, ByRef Col As Integer)
            Dim m As Match = Regex.Match(Address.Trim().ToUpper(), "^\$?([A-Z]{1,3})\$?([0-9]{1,7})$")
            If Not m.Success Then
                Throw New ArgumentException("Not a cell address: " & Address)
            End If
            Col = ColumnNumber(m.Groups(1).Value)
            Row = CInt(m.Groups(2).Value)
            If Row < 1 OrElse Row > Worksheet.MaxRow OrElse Col > Worksheet.MaxCol Then
                Throw New ArgumentException("Not a cell address: " & Address)
            End If
        End Sub

        ''' <summary>
        ''' "A" is 1, "Z" 26, "AA" 27; the OleDb replacement uses it too.
        ''' </summary>
        Friend Shared Function ColumnNumber(ByVal Letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In Letters.ToUpper()
                n = n * 26 + Asc(ch) - Asc("A"c) + 1
            Next
            Return n
        End Function

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2, True)
            End Get
        End Property

        ''' <summary>
        ''' The Index-th (1-based) column of a range from Columns, else the Index-th row.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
            Get
                If ByColumns Then
                    Return New Range(Sheet, Row1, Col1 + Index - 1, Row2, Col1 + Index - 1)
                End If
                Return New Range(Sheet, Row1 + Index - 1, Col1, Row1 + Index - 1, Col2)
            End Get
        End Property

        ''' <summary>
        ''' A block at least as wide as it is tall (a row) moves the cells below it down; a taller
        ''' one (a column) moves the cells on its right to the right.
        ''' </summary>
        Public Sub Insert()
            Sheet.Shift(Row1, Col1, Row2, Col2, Row2 - Row1 <= Col2 - Col1, False)
        End Sub

        ''' <summary>
        ''' Removes the block's cells and moves the cells below (for a row) or on the right (for a
        ''' column) back over it.
        ''' </summary>
        Public Sub Delete()
            Sheet.Shift(Row1, Col1, Row2, Col2, Row2 - Row1 <= Col2 - Col1, True)
        End Sub

        Friend Function GetProp(ByVal Name As String) As Object
            Dim cell As Dictionary(Of String, Object) = Sheet.Cell(Row1, Col1)
            If cell.ContainsKey(Name) Then Return cell(Name)
            If Defaults.ContainsKey(Name) Then Return Defaults(Name)
            Return Nothing
        End Function

        Friend Sub SetProp(ByVal Name As String, ByVal Value As Object)
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    Sheet.Cell(r, c)(Name) = Value
                Next
            Next
        End Sub

        ''' <summary>
        ''' A constant; a formula cell's Value is Nothing, since nothing is calculated.
        ''' </summary>
        Public Property Value As Object
            Get
                Return GetProp("Value")
            End Get
            Set(ByVal v As Object)
                SetProp("Formula", Nothing)
                SetProp("Value", v)
            End Set
        End Property

        ''' <summary>
        ''' Text starting with "=" is stored as a formula, anything else as a constant. Reading gives
        ''' the formula, else the constant as text ("" for an empty cell).
        ''' </summary>
        Public Property Formula As Object
            Get
                If HasFormula Then Return GetProp("Formula")
                Return If(GetProp("Value") Is Nothing, "", GetProp("Value").ToString)
            End Get
            Set(ByVal v As Object)
                If v IsNot Nothing AndAlso v.ToString.StartsWith("=") Then
                    SetProp("Value", Nothing)
                    SetProp("Formula", v.ToString)
                Else
                    Value = v
                End If
            End Set
        End Property

        ''' <summary>
        ''' The formula with its A1 references written in R1C1 from this range's top-left cell: seen
        ''' from A2, "B1" is "R[-1]C[1]" and "$B$1" is "R1C2". Setting it turns R1C1 references back
        ''' into A1 from the same cell.
        ''' </summary>
        Public Property FormulaR1C1 As Object
            Get
                If Not HasFormula Then Return Formula
                Return Regex.Replace(GetProp("Formula").ToString, "(?<![A-Z0-9_])(\$?)([A-Z]{1,3})(\$?)([0-9]+)(?![A-Z0-9_(])", Function(m) "R" & Offset(m.Groups(3).Value, CInt(m.Groups(4).Value), Row1) & "C" & Offset(m.Groups(1).Value, ColumnNumber(m.Groups(2).Value), Col1), RegexOptions.IgnoreCase)
            End Get
            Set(ByVal v As Object)
                If v Is Nothing OrElse Not v.ToString.StartsWith("=") Then
                    Formula = v
                Else
                    Formula = Regex.Replace(v.ToString, "(?<![A-Z0-9_])R(\[-?[0-9]+\]|[0-9]*)C(\[-?[0-9]+\]|[0-9]*)(?![A-Z0-9_(])", Function(m) Reference(m.Groups(2).Value, Col1, True) & Reference(m.Groups(1).Value, Row1, False), RegexOptions.IgnoreCase)
                End If
            End Set
        End Property

        ''' <summary>
        ''' One R1C1 part from an A1 row or column number: the number where Dollar is "$", else its
        ''' distance from Origin in brackets, or nothing where it is Origin.
        ''' </summary>
        Private Shared Function Offset(ByVal Dollar As String, ByVal Number As Integer, ByVal Origin As Integer) As String
            If Dollar = "$" Then Return Number.ToString
            If Number = Origin Then Return ""
            Return "[" & (Number - Origin) & "]"
        End Function

        ''' <summary>
        ''' One A1 row or column from an R1C1 part: "5" gives "$5" (or "$E"), "[-1]" the one before
        ''' Origin, "" Origin itself.
        ''' </summary>
        Private Shared Function Reference(ByVal Part As String, ByVal Origin As Integer, ByVal IsColumn As Boolean) As String
            Dim absolute As Boolean = Part <> "" AndAlso Not Part.StartsWith("[")
            Dim n As Integer = If(Part = "", Origin, If(absolute, CInt(Part), Origin + CInt(Part.Trim("["c, "]"c))))
            Return If(absolute, "$", "") & If(IsColumn, ColumnLetters(n), n.ToString)
        End Function

        ''' <summary>
        ''' 1 is "A", 26 "Z", 27 "AA".
        ''' </summary>
        Private Shared Function ColumnLetters(ByVal Number As Integer) As String
            Dim letters As String = ""
            While Number > 0
                letters = Chr(Asc("A"c) + (Number - 1) Mod 26) & letters
                Number = (Number - 1) \ 26
            End While
            Return letters
        End Function

        Public ReadOnly Property HasFormula As Boolean
            Get
                Return GetProp("Formula") IsNot Nothing
            End Get
        End Property

        Public Property NumberFormat As Object
            Get
                Return GetProp("NumberFormat")
            End Get
            Set(ByVal v As Object)
                SetProp("NumberFormat", v)
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetProp("HorizontalAlignment")
            End Get
            Set(ByVal v As Object)
                SetProp("HorizontalAlignment", v)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>
        ''' Records the block as merged; the cells keep their values.
        ''' </summary>
        Public Sub Merge(ByVal Across As Object)
            SetProp("MergeCells", True)
        End Sub

        Public ReadOnly Property MergeCells As Object
            Get
                Return GetProp("MergeCells")
            End Get
        End Property

        ''' <summary>
        ''' Selection is not kept: nothing here reads it.
        ''' </summary>
        Public Sub [Select]()
        End Sub

        Public Sub Copy()
            Dim block(Row2 - Row1, Col2 - Col1) As Dictionary(Of String, Object)
            For r As Integer = Row1 To Row2
                For c As Integer = Col1 To Col2
                    block(r - Row1, c - Col1) = New Dictionary(Of String, Object)(Sheet.Cell(r, c))
                Next
            Next
            Clipboard = block
        End Sub

        ''' <summary>
        ''' Lays the copied block onto the sheet from this range's top-left cell, taking the
        ''' properties that Paste names. Column widths are not kept, so xlPasteColumnWidths changes
        ''' nothing. SkipBlanks and Transpose are not used.
        ''' </summary>
        Public Sub PasteSpecial(ByVal Paste As XlPasteType, ByVal Operation As XlPasteSpecialOperation, ByVal SkipBlanks As Object, ByVal Transpose As Object)
            Try
                If Clipboard Is Nothing Then
                    Throw New InvalidOperationException("Nothing has been copied.")
                End If
                Dim formats() As String = {"NumberFormat", "Bold", "Italic", "Size", "Color", "HorizontalAlignment"}
                Dim names As New List(Of String)
                Select Case Paste
                    Case XlPasteType.xlPasteValues
                        names.Add("Value")
                    Case XlPasteType.xlPasteFormats
                        names.AddRange(formats)
                    Case XlPasteType.xlPasteAllExceptBorders
                        names.AddRange({"Value", "Formula", "MergeCells"})
                        names.AddRange(formats)
                    Case XlPasteType.xlPasteValuesAndNumberFormats
                        names.AddRange({"Value", "NumberFormat"})
                    Case XlPasteType.xlPasteFormulas
                        names.AddRange({"Value", "Formula"})
                End Select
                For r As Integer = 0 To Clipboard.GetUpperBound(0)
                    For c As Integer = 0 To Clipboard.GetUpperBound(1)
                        Dim source As Dictionary(Of String, Object) = Clipboard(r, c)
                        Dim target As Dictionary(Of String, Object) = Sheet.Cell(Row1 + r, Col1 + c)
                        ' Values alone leave no formula behind.
                        If names.Contains("Value") Then target.Remove("Formula")
                        For Each name As String In names
                            If source.ContainsKey(name) Then
                                target(name) = source(name)
                            Else
                                target.Remove(name)
                            End If
                        Next
                    Next
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
    End Class

    Public Class Font
        Private ReadOnly Cells As Range

        Friend Sub New(ByVal _Cells As Range)
            Cells = _Cells
        End Sub

        Public Property Bold As Object
            Get
                Return Cells.GetProp("Bold")
            End Get
            Set(ByVal v As Object)
                Cells.SetProp("Bold", v)
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return Cells.GetProp("Italic")
            End Get
            Set(ByVal v As Object)
                Cells.SetProp("Italic", v)
            End Set
        End Property

        Public Property Size As Object
            Get
                Return Cells.GetProp("Size")
            End Get
            Set(ByVal v As Object)
                Cells.SetProp("Size", v)
            End Set
        End Property

        Public Property Color As Object
            Get
                Return Cells.GetProp("Color")
            End Get
            Set(ByVal v As Object)
                Cells.SetProp("Color", v)
            End Set
        End Property
    End Class

End Namespace
