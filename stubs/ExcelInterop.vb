' Stand-in for Microsoft.Office.Interop.Excel: Excel automation needs COM and Office, which are
' not there under Mono, so this hands workbook work to ClosedXML. Only the members src/ calls are
' here, written from those calls. Values and saving are real; formatting is kept where ClosedXML
' has an equivalent (fill, bold, borders, alignment, merges, column widths).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Global.Microsoft.Office.Interop.Excel

    ' Only the enum members the callers name, with the numbers Excel uses for them.
    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
    End Enum

    Public Enum XlBordersIndex
        xlEdgeRight = 10
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    ''' <summary>An Excel instance: owns the workbooks opened or added through it.</summary>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()
        Public Property DisplayAlerts As Boolean = True

        ''' <summary>The workbook opened or added last and not closed yet.</summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Last
            End Get
        End Property

        ''' <summary>Ends the instance; unsaved changes are dropped, as Excel does.</summary>
        Public Sub Quit()
            Workbooks.Close()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly books As New List(Of Workbook)

        ''' <summary>Opens an .xlsx read-write; Save writes it back to the same path.</summary>
        Public Function Open(Filename As String) As Workbook
            Dim b As New Workbook(New XLWorkbook(Filename), Filename)
            books.Add(b)
            Return b
        End Function

        ''' <summary>A new workbook with one empty sheet, as Excel gives it.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Dim wb As New XLWorkbook()
            wb.Worksheets.Add("Hoja1").SetTabActive()
            Dim b As New Workbook(wb, Nothing)
            books.Add(b)
            Return b
        End Function

        ''' <summary>1-based position, or the workbook's file name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Return books.First(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                End If
                Return books(CInt(Index) - 1)
            End Get
        End Property

        Friend ReadOnly Property Last As Workbook
            Get
                Return books.LastOrDefault()
            End Get
        End Property

        ''' <summary>Closes every workbook without saving.</summary>
        Public Sub Close()
            For Each b In books
                b.Book.Dispose()
            Next
            books.Clear()
        End Sub
    End Class

    Public Class Workbook
        Friend ReadOnly Book As XLWorkbook
        Private path As String

        Friend Sub New(book As XLWorkbook, path As String)
            Me.Book = book
            Me.path = path
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(path Is Nothing, "", IO.Path.GetFileName(path))
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Book)
            End Get
        End Property

        Public Sub Save()
            If path Is Nothing Then Throw New InvalidOperationException("The workbook has never been saved; use SaveAs.")
            Book.Save()
        End Sub

        Public Sub SaveAs(Filename As Object)
            path = CStr(Filename)
            Book.SaveAs(path)
        End Sub
    End Class

    ''' <summary>The worksheets of a workbook, in tab order.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            Me.book = book
        End Sub

        ''' <summary>1-based position, or the sheet name (case-insensitive).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then Return New Worksheet(book.Worksheet(CStr(Index)))
                Return New Worksheet(book.Worksheet(CInt(Index)))
            End Get
        End Property

        ''' <summary>
        ''' Adds a sheet named HojaN. As in Excel, with no Before/After it goes before the active
        ''' sheet and becomes the active one.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Worksheet
            Dim pos As Integer
            If TypeOf Before Is Worksheet Then
                pos = DirectCast(Before, Worksheet).Sheet.Position
            ElseIf TypeOf After Is Worksheet Then
                pos = DirectCast(After, Worksheet).Sheet.Position + 1
            Else
                Dim active = book.Worksheets.FirstOrDefault(Function(s) s.TabActive)
                pos = If(active Is Nothing, 1, active.Position)
            End If
            Dim n As Integer = book.Worksheets.Count + 1
            While book.Worksheets.Contains("Hoja" & n)
                n += 1
            End While
            Dim ws = book.Worksheets.Add("Hoja" & n, pos)
            For Each s In book.Worksheets
                s.TabSelected = False
            Next
            ws.SetTabActive()
            ws.TabSelected = True
            Return New Worksheet(ws)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return book.Worksheets.OrderBy(Function(s) s.Position).Select(Function(s) New Worksheet(s)).ToList().GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Friend ReadOnly Sheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.Name
            End Get
            Set(value As String)
                Sheet.Name = value
            End Set
        End Property

        ''' <summary>Every cell of the sheet; Cells(r, c) and Cells.Range("B5") index from A1.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, 1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:B2"), Range("A1", "B2") or Range(Cells(1, 1), Cells(2, 2)).</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Return Cells.Range(Cell1, Cell2)
        End Function

        ''' <summary>
        ''' From the first to the last cell holding a value, a format or a merge, as Excel's
        ''' UsedRange (it need not start at A1). A1 alone when the sheet is empty.
        ''' </summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim u = Sheet.RangeUsed(XLCellsUsedOptions.Contents Or XLCellsUsedOptions.NormalFormats Or XLCellsUsedOptions.MergedRanges)
                If u Is Nothing Then Return New Range(Sheet, 1, 1, 1, 1)
                Return New Range(Sheet, u.RangeAddress.FirstAddress.RowNumber, u.RangeAddress.FirstAddress.ColumnNumber,
                                 u.RangeAddress.LastAddress.RowNumber, u.RangeAddress.LastAddress.ColumnNumber)
            End Get
        End Property
    End Class

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    ''' <summary>A rectangle of cells on one sheet (rows r1..r2, columns c1..c2).</summary>
    Public Class Range
        Private Const xlNone As Integer = -4142

        Friend ReadOnly Sheet As IXLWorksheet
        Friend ReadOnly r1, c1, r2, c2 As Integer
        Private ReadOnly kind As RangeKind

        Friend Sub New(sheet As IXLWorksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As RangeKind = RangeKind.Cells)
            Me.Sheet = sheet
            Me.r1 = Math.Min(r1, r2) : Me.r2 = Math.Max(r1, r2)
            Me.c1 = Math.Min(c1, c2) : Me.c2 = Math.Max(c1, c2)
            Me.kind = kind
            If Me.r1 < 1 OrElse Me.c1 < 1 OrElse Me.r2 > XLHelper.MaxRowNumber OrElse Me.c2 > XLHelper.MaxColumnNumber Then
                Throw New ArgumentException("The range is outside the sheet.")
            End If
        End Sub

        Private ReadOnly Property XL As IXLRange
            Get
                Return Sheet.Range(r1, c1, r2, c2)
            End Get
        End Property

        Private ReadOnly Property First As IXLCell
            Get
                Return Sheet.Cell(r1, c1)
            End Get
        End Property

        ''' <summary>
        ''' Cells(r, c) counts from this range's top-left cell; one argument is the n-th cell
        ''' (row by row) or an address. Setting it sets the cell's Value.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return At(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                At(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Private Function At(RowIndex As Object, ColumnIndex As Object) As Range
            Dim r, c As Integer
            If ColumnIndex Is Nothing Then
                If TypeOf RowIndex Is String Then Return Range(RowIndex)
                Dim n As Integer = CInt(RowIndex) - 1
                Dim w As Integer = c2 - c1 + 1
                r = n \ w + 1 : c = n Mod w + 1
            Else
                r = CInt(RowIndex)
                c = If(TypeOf ColumnIndex Is String, XLHelper.GetColumnNumberFromLetter(CStr(ColumnIndex).ToUpperInvariant()), CInt(ColumnIndex))
            End If
            Return New Range(Sheet, r1 + r - 1, c1 + c - 1, r1 + r - 1, c1 + c - 1)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, r1, c1, r2, c2)
            End Get
        End Property

        ''' <summary>
        ''' Addresses are relative to this range's top-left cell (for Worksheet.Cells they are
        ''' plain addresses); Range arguments are taken as they are.
        ''' </summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim a = Corners(Cell1)
            Dim b = If(Cell2 Is Nothing, a, Corners(Cell2))
            Return New Range(Sheet, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
        End Function

        Private Shared ReadOnly CellRef As New Regex("^\$?([A-Za-z]{1,3})\$?([0-9]{1,7})$")

        ''' <summary>{row1, col1, row2, col2} of a Range argument or an "A1" / "A1:B2" address.</summary>
        Private Function Corners(cell As Object) As Integer()
            If TypeOf cell Is Range Then
                Dim x = DirectCast(cell, Range)
                Return {x.r1, x.c1, x.r2, x.c2}
            End If
            Dim parts = CStr(cell).Trim().Split(":"c)
            If parts.Length > 2 Then Throw New ArgumentException("Bad range address: " & CStr(cell))
            Dim res(3) As Integer
            For i = 0 To 1
                Dim m = CellRef.Match(parts(Math.Min(i, parts.Length - 1)))
                If Not m.Success Then Throw New ArgumentException("Bad range address: " & CStr(cell))
                res(i * 2) = r1 - 1 + CInt(m.Groups(2).Value)
                res(i * 2 + 1) = c1 - 1 + XLHelper.GetColumnNumberFromLetter(m.Groups(1).Value.ToUpperInvariant())
            Next
            Return res
        End Function

        Public ReadOnly Property Row As Integer
            Get
                Return r1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return c1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, r1, c1, r2, c2, RangeKind.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, r1, c1, r2, c2, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>Rows for .Rows, columns for .Columns, cells otherwise.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Select Case kind
                    Case RangeKind.Rows : Return r2 - r1 + 1
                    Case RangeKind.Columns : Return c2 - c1 + 1
                    Case Else : Return CInt(CLng(r2 - r1 + 1) * (c2 - c1 + 1))
                End Select
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, 1, c1, XLHelper.MaxRowNumber, c2, RangeKind.Columns)
            End Get
        End Property

        ''' <summary>
        ''' As Excel gives it: Nothing for an empty cell, Double for numbers, Date for dates and
        ''' times, Boolean, String for text. Several cells read as a 1-based Object(,) array.
        ''' Setting writes every cell of the range.
        ''' </summary>
        Public Property Value As Object
            Get
                If r1 = r2 AndAlso c1 = c2 Then Return Read(First)
                Dim arr = Array.CreateInstance(GetType(Object), {r2 - r1 + 1, c2 - c1 + 1}, {1, 1})
                For r = r1 To r2
                    For c = c1 To c2
                        arr.SetValue(Read(Sheet.Cell(r, c)), r - r1 + 1, c - c1 + 1)
                    Next
                Next
                Return arr
            End Get
            Set(value As Object)
                If TypeOf value Is Range Then value = DirectCast(value, Range).Value
                For r = r1 To r2
                    For c = c1 To c2
                        Write(Sheet.Cell(r, c), value)
                    Next
                Next
            End Set
        End Property

        Private Shared Function Read(cell As IXLCell) As Object
            Dim v As Object
            Try
                v = cell.Value
            Catch
                v = cell.CachedValue
            End Try
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is String Then
                If CStr(v) = "" AndAlso Not cell.HasFormula Then Return Nothing
                Select Case cell.DataType
                    Case XLDataType.Number
                        Dim d As Double
                        If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
                    Case XLDataType.Boolean
                        Return CStr(v) = "1" OrElse String.Equals(CStr(v), "true", StringComparison.OrdinalIgnoreCase)
                End Select
                Return v
            End If
            If TypeOf v Is DateTime OrElse TypeOf v Is Boolean Then Return v
            If TypeOf v Is TimeSpan Then Return Date.FromOADate(DirectCast(v, TimeSpan).TotalDays)
            If IsNumeric(v) Then Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
            Return v.ToString()
        End Function

        ''' <summary>
        ''' Nothing or "" empties the cell. Text that reads as a number in the current culture
        ''' becomes a number, as when typed into Excel, unless the cell is formatted as text (@);
        ''' other text stays text (no date guessing).
        ''' </summary>
        Private Shared Sub Write(cell As IXLCell, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                cell.Clear(XLClearOptions.Contents)
            ElseIf TypeOf value Is DateTime Then
                cell.SetValue(CDate(value))
            ElseIf TypeOf value Is Boolean Then
                cell.SetValue(CBool(value))
            ElseIf TypeOf value Is String OrElse TypeOf value Is Char Then
                Dim s As String = value.ToString()
                Dim d As Double
                Dim asText = cell.Style.NumberFormat.NumberFormatId = 49 OrElse cell.Style.NumberFormat.Format = "@"
                If Not asText AndAlso Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) AndAlso Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) Then
                    cell.SetValue(d)
                Else
                    cell.SetValue(Of String)(s)
                End If
            ElseIf IsNumeric(value) Then
                cell.SetValue(Convert.ToDouble(value))
            Else
                cell.SetValue(Of String)(value.ToString())
            End If
        End Sub

        ''' <summary>
        ''' The displayed text of the top-left cell ("" when empty): numbers and dates go through
        ''' the cell's number format in the current culture, as Excel shows them.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                Dim v = Read(First)
                If v Is Nothing Then Return ""
                If TypeOf v Is String Then Return CStr(v)
                If TypeOf v Is Boolean Then Return v.ToString().ToUpperInvariant()
                Dim nf = First.Style.NumberFormat
                Dim code As String = nf.Format
                If String.IsNullOrEmpty(code) Then
                    Select Case nf.NumberFormatId
                        Case 1 : code = "0"
                        Case 2 : code = "0.00"
                        Case 3 : code = "#,##0"
                        Case 4 : code = "#,##0.00"
                        Case 9 : code = "0%"
                        Case 10 : code = "0.00%"
                        Case 11 : code = "0.00E+00"
                        Case 14 : Return DateOf(v).ToString("d", CultureInfo.CurrentCulture)
                        Case 20 : code = "h:mm"
                        Case 21 : code = "h:mm:ss"
                        Case 22 : Return DateOf(v).ToString("g", CultureInfo.CurrentCulture)
                        Case 49 : code = "@"
                        Case Else
                            If TypeOf v Is DateTime Then Return DateOf(v).ToString("d", CultureInfo.CurrentCulture)
                            code = "General"
                    End Select
                End If
                Try
                    Dim f As New ExcelNumberFormat.NumberFormat(code)
                    If f.IsValid Then Return f.Format(v, CultureInfo.CurrentCulture)
                Catch
                End Try
                Return Convert.ToString(v, CultureInfo.CurrentCulture)
            End Get
        End Property

        Private Shared Function DateOf(v As Object) As Date
            Return If(TypeOf v Is DateTime, CDate(v), Date.FromOADate(CDbl(v)))
        End Function

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        ''' <summary>Borders sets every line of the range; Borders(edge) one outer edge.</summary>
        Public ReadOnly Property Borders(Optional Index As Object = Nothing) As Borders
            Get
                Return New Borders(Me, If(Index Is Nothing, 0, CInt(Index)))
            End Get
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return If(First.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center, CInt(XlHAlign.xlHAlignCenter), 1)
            End Get
            Set(value As Object)
                XL.Style.Alignment.Horizontal = If(CInt(value) = XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.General)
            End Set
        End Property

        Public Property MergeCells As Object
            Get
                Return XL.IsMerged()
            End Get
            Set(value As Object)
                If CBool(value) Then
                    If r1 <> r2 OrElse c1 <> c2 Then XL.Merge()
                ElseIf XL.IsMerged() Then
                    XL.Unmerge()
                End If
            End Set
        End Property

        Public Property ColumnWidth As Object
            Get
                Return Sheet.Column(c1).Width
            End Get
            Set(value As Object)
                For c = c1 To c2
                    Sheet.Column(c).Width = CDbl(value)
                Next
            End Set
        End Property

        ''' <summary>Fits the used columns (or rows, for .Rows) of this range to their contents.</summary>
        Public Sub AutoFit()
            Dim u = Sheet.RangeUsed()
            If u Is Nothing Then Return
            Try
                If kind = RangeKind.Rows Then
                    For r = Math.Max(r1, u.RangeAddress.FirstAddress.RowNumber) To Math.Min(r2, u.RangeAddress.LastAddress.RowNumber)
                        Sheet.Row(r).AdjustToContents()
                    Next
                Else
                    For c = Math.Max(c1, u.RangeAddress.FirstAddress.ColumnNumber) To Math.Min(c2, u.RangeAddress.LastAddress.ColumnNumber)
                        Sheet.Column(c).AdjustToContents()
                    Next
                End If
            Catch
                ' Measuring text needs System.Drawing fonts; without them widths stay as they are.
            End Try
        End Sub

        ' --- Excel's default 56-colour palette: ColorIndex n is OOXML indexed colour n + 7. ---

        Friend Shared Function PaletteColor(index As Integer) As Drawing.Color
            Return XLColor.IndexedColors(index + 7).Color
        End Function

        ''' <summary>The ColorIndex Excel reports for a colour: the nearest palette entry.</summary>
        Friend Function ColorIndexOf(color As XLColor) As Integer
            If color Is Nothing OrElse Not color.HasValue Then Return xlNone
            Dim rgb As Drawing.Color
            Select Case color.ColorType
                Case XLColorType.Indexed
                    If color.Indexed >= 8 AndAlso color.Indexed <= 63 Then Return color.Indexed - 7
                    If color.Indexed > 63 Then Return xlNone
                    rgb = color.Color
                Case XLColorType.Theme
                    rgb = Sheet.Workbook.Theme.ResolveThemeColor(color.ThemeColor).Color
                Case Else
                    rgb = color.Color
            End Select
            Dim best As Integer = xlNone, bestDist As Integer = Integer.MaxValue
            For i = 1 To 56
                Dim p = PaletteColor(i)
                Dim d = (CInt(p.R) - rgb.R) ^ 2 + (CInt(p.G) - rgb.G) ^ 2 + (CInt(p.B) - rgb.B) ^ 2
                If d < bestDist Then best = i : bestDist = CInt(d)
            Next
            Return best
        End Function

        Friend Shared Function IsNone(index As Object) As Boolean
            Return index Is Nothing OrElse CInt(index) <= 0 OrElse CInt(index) > 56
        End Function

        Friend ReadOnly Property Style As IXLStyle
            Get
                Return XL.Style
            End Get
        End Property

        Friend ReadOnly Property FirstStyle As IXLStyle
            Get
                Return First.Style
            End Get
        End Property

        Friend Function Part(rowFrom As Integer, colFrom As Integer, rowTo As Integer, colTo As Integer) As IXLRange
            Return Sheet.Range(rowFrom, colFrom, rowTo, colTo)
        End Function
    End Class

    Public Class Interior
        Private ReadOnly rng As Range

        Friend Sub New(rng As Range)
            Me.rng = rng
        End Sub

        ''' <summary>
        ''' Excel palette index (3 red, 4 green, 6 yellow...). Written as a solid RGB fill so any
        ''' reader sees the colour; read back as the nearest palette index, -4142 when unfilled.
        ''' </summary>
        Public Property ColorIndex As Object
            Get
                Dim f = rng.FirstStyle.Fill
                If f.PatternType = XLFillPatternValues.None Then Return -4142
                Return rng.ColorIndexOf(f.BackgroundColor)
            End Get
            Set(value As Object)
                If Range.IsNone(value) Then
                    rng.Style.Fill.PatternType = XLFillPatternValues.None
                Else
                    rng.Style.Fill.PatternType = XLFillPatternValues.Solid
                    rng.Style.Fill.BackgroundColor = XLColor.FromColor(Range.PaletteColor(CInt(value)))
                End If
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly rng As Range

        Friend Sub New(rng As Range)
            Me.rng = rng
        End Sub

        Public Property Bold As Object
            Get
                Return rng.FirstStyle.Font.Bold
            End Get
            Set(value As Object)
                rng.Style.Font.Bold = CBool(value)
            End Set
        End Property
    End Class

    ''' <summary>The lines of a range: all of them (edge 0) or one outer edge (7 left .. 10 right).</summary>
    Public Class Borders
        Private ReadOnly rng As Range
        Private ReadOnly edge As Integer

        Friend Sub New(rng As Range, edge As Integer)
            Me.rng = rng
            Me.edge = edge
        End Sub

        Private Sub SetLine(style As XLBorderStyleValues?, color As XLColor)
            Dim r = rng
            Select Case edge
                Case 7 : SetSide(r.Part(r.r1, r.c1, r.r2, r.c1).Style.Border, "L", style, color)
                Case 8 : SetSide(r.Part(r.r1, r.c1, r.r1, r.c2).Style.Border, "T", style, color)
                Case 9 : SetSide(r.Part(r.r2, r.c1, r.r2, r.c2).Style.Border, "B", style, color)
                Case 10 : SetSide(r.Part(r.r1, r.c2, r.r2, r.c2).Style.Border, "R", style, color)
                Case Else : SetSide(r.Style.Border, "LTBR", style, color)
            End Select
        End Sub

        Private Shared Sub SetSide(b As IXLBorder, sides As String, style As XLBorderStyleValues?, color As XLColor)
            If style.HasValue Then
                If sides.Contains("L") Then b.LeftBorder = style.Value
                If sides.Contains("T") Then b.TopBorder = style.Value
                If sides.Contains("B") Then b.BottomBorder = style.Value
                If sides.Contains("R") Then b.RightBorder = style.Value
            End If
            If color IsNot Nothing Then
                If sides.Contains("L") Then b.LeftBorderColor = color
                If sides.Contains("T") Then b.TopBorderColor = color
                If sides.Contains("B") Then b.BottomBorderColor = color
                If sides.Contains("R") Then b.RightBorderColor = color
            End If
        End Sub

        ''' <summary>The style of the line read on the top-left cell.</summary>
        Private ReadOnly Property Current As XLBorderStyleValues
            Get
                Dim b = rng.FirstStyle.Border
                Select Case edge
                    Case 7 : Return b.LeftBorder
                    Case 8 : Return b.TopBorder
                    Case 9 : Return b.BottomBorder
                    Case Else : Return b.RightBorder
                End Select
            End Get
        End Property

        ''' <summary>xlContinuous (1) draws a thin line, -4142 removes it.</summary>
        Public Property LineStyle As Object
            Get
                Return If(Current = XLBorderStyleValues.None, -4142, CInt(XlLineStyle.xlContinuous))
            End Get
            Set(value As Object)
                SetLine(If(CInt(value) = -4142 OrElse CInt(value) = 0, XLBorderStyleValues.None, XLBorderStyleValues.Thin), Nothing)
            End Set
        End Property

        ''' <summary>1 hairline, 2 thin, -4138 medium, 4 thick.</summary>
        Public Property Weight As Object
            Get
                Select Case Current
                    Case XLBorderStyleValues.Hair : Return 1
                    Case XLBorderStyleValues.Medium : Return -4138
                    Case XLBorderStyleValues.Thick : Return 4
                    Case Else : Return CInt(XlBorderWeight.xlThin)
                End Select
            End Get
            Set(value As Object)
                Dim s As XLBorderStyleValues
                Select Case CInt(value)
                    Case 1 : s = XLBorderStyleValues.Hair
                    Case -4138 : s = XLBorderStyleValues.Medium
                    Case 4 : s = XLBorderStyleValues.Thick
                    Case Else : s = XLBorderStyleValues.Thin
                End Select
                SetLine(s, Nothing)
            End Set
        End Property

        ''' <summary>Palette index of the line; 0 or less leaves it automatic (black).</summary>
        Public Property ColorIndex As Object
            Get
                Dim b = rng.FirstStyle.Border
                Return rng.ColorIndexOf(If(edge = 7, b.LeftBorderColor, If(edge = 8, b.TopBorderColor, If(edge = 9, b.BottomBorderColor, b.RightBorderColor))))
            End Get
            Set(value As Object)
                If Not Range.IsNone(value) Then SetLine(Nothing, XLColor.FromColor(Range.PaletteColor(CInt(value))))
            End Set
        End Property

        ''' <summary>Accepted and not kept (ClosedXML has no tint on border colours set this way).</summary>
        Public Property TintAndShade As Object = 0
    End Class

End Namespace
