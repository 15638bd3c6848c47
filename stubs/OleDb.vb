' Replaces the OLE DB members that sys_ExportExcel.vb calls to read .xls sheets through the Jet 4.0
' provider, which exists only on 32-bit Windows (Mono's System.Data.OleDb is not implemented). The
' global namespace OleDb is found before System.Data.OleDb; the workbook is read with
' ExcelDataReader. Only "Select * from [<sheet>$<range>]" is understood, read as Jet reads it with
' HDR=YES.
Namespace OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly FileName As String
        ''' <summary>
        ''' Each worksheet's rows of cell values, by sheet name, read on Open.
        ''' </summary>
        Friend Sheets As Dictionary(Of String, List(Of Object()))

        Public Sub New(ByVal connectionString As String)
            FileName = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Sub

        Public Sub Open()
            Try
                Using stream As IO.FileStream = IO.File.OpenRead(FileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                    Sheets = New Dictionary(Of String, List(Of Object()))
                    Do
                        Dim rows As New List(Of Object())
                        While reader.Read()
                            Dim row(reader.FieldCount - 1) As Object
                            For i As Integer = 0 To reader.FieldCount - 1
                                row(i) = reader.GetValue(i)
                            Next
                            rows.Add(row)
                        End While
                        Sheets(reader.Name) = rows
                    Loop While reader.NextResult()
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        Public Sub Close()
            Sheets = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' A TABLE_NAME row for each worksheet, named as Jet names it ("Sheet1$") and in its order,
        ''' by name.
        ''' </summary>
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions() As Object) As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("TABLE_NAME", GetType(String))
            For Each name As String In Sheets.Keys.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase)
                dt.Rows.Add(name & "$")
            Next
            Return dt
        End Function
    End Class

    Public Class OleDbCommand
        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal cmdText As String, ByVal _Connection As OleDbConnection)
            CommandText = cmdText
            Connection = _Connection
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Command As OleDbCommand

        Public Sub New(ByVal selectCommand As OleDbCommand)
            Command = selectCommand
        End Sub

        ''' <summary>
        ''' Adds a table named srcTable holding the range's cells: its first row gives the column
        ''' names ("F1", "F2", ... where empty), the rows under it are the data. Rows and columns
        ''' past the sheet's last used ones are not returned. A column whose values share one type
        ''' keeps it; a mixed one is text.
        ''' </summary>
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Try
                Dim m As Match = Regex.Match(Command.CommandText, "^Select \* from \[(.+)\$([A-Z]+)([0-9]+):([A-Z]+)([0-9]+)\]$", RegexOptions.IgnoreCase)
                If Not m.Success Then
                    Throw New ArgumentException("Syntax error in query: " & Command.CommandText)
                End If
                If Not Command.Connection.Sheets.ContainsKey(m.Groups(1).Value) Then
                    Throw New ArgumentException("Cannot find the object '" & m.Groups(1).Value & "$'.")
                End If
                Dim rows As List(Of Object()) = Command.Connection.Sheets(m.Groups(1).Value)
                Dim row1 As Integer = CInt(m.Groups(3).Value)
                Dim col1 As Integer = Microsoft.Office.Interop.Excel.Range.ColumnNumber(m.Groups(2).Value)
                If row1 < 1 OrElse CInt(m.Groups(5).Value) < 1 Then
                    Throw New ArgumentException("'" & m.Groups(2).Value & m.Groups(3).Value & ":" & m.Groups(4).Value & m.Groups(5).Value & "' is not a valid range.")
                End If
                Dim row2 As Integer = Math.Min(CInt(m.Groups(5).Value), rows.Count)
                Dim col2 As Integer = Math.Min(Microsoft.Office.Interop.Excel.Range.ColumnNumber(m.Groups(4).Value), If(rows.Count = 0, 0, rows.Max(Function(r) r.Length)))
                Dim cell = Function(r As Integer, c As Integer) If(c <= rows(r - 1).Length, rows(r - 1)(c - 1), Nothing)

                Dim table As New DataTable(srcTable)
                For c As Integer = col1 To col2
                    Dim header As Object = If(row1 <= rows.Count, cell(row1, c), Nothing)
                    Dim col As Integer = c
                    Dim types As List(Of Type) = Enumerable.Range(row1 + 1, Math.Max(row2 - row1, 0)).Select(Function(r) cell(r, col)).Where(Function(v) v IsNot Nothing).Select(Function(v) v.GetType()).Distinct().ToList()
                    table.Columns.Add(If(header Is Nothing OrElse header.ToString = "", "F" & (c - col1 + 1), header.ToString), If(types.Count = 1, types(0), GetType(String)))
                Next
                For r As Integer = row1 + 1 To row2
                    Dim values(col2 - col1) As Object
                    For c As Integer = col1 To col2
                        values(c - col1) = If(cell(r, c), DBNull.Value)
                    Next
                    table.Rows.Add(values)
                Next
                dataSet.Tables.Add(table)
                Return table.Rows.Count
            Catch ex As Exception
                Throw ex
            End Try
        End Function
    End Class

End Namespace
