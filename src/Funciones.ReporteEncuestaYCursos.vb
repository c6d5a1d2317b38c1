' Builds survey and course reports. The Excel routine asks for an .xlsx destination and drives
' Excel through COM interop. It writes one row per survey response with one cell per answer
' character, adds merged topic headers above the question columns, saves and closes the workbook,
' then opens the saved file. The four report functions follow one pattern: get a base table from
' ConexionDB, narrow it to the given courses (course variants only), append one Decimal column per
' test named by the test's Id in the order of the tests view, then pass it to a ConexionDB hist
' routine picked by tabla and return it.
Imports Microsoft.Office.Interop
Imports Excel = Microsoft.Office.Interop.Excel
Imports itspdf = iTextSharp.text.pdf
Imports itsp = iTextSharp.text
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Partial Public Class Funciones
#Region "Subrutinas"
    ''' <summary>
    ''' Sheet layout: rows 1 to 3 hold headers and responses start at row 4. Columns 1 to 3 hold the
    ''' sequence number, date and group, and question k lands in column k+3, so the question number
    ''' row and the topic ranges line up with the answer cells.
    ''' </summary>
    Public Shared Sub ReporteGeneralEncuestaExcel(rutacn As String, dgv As DataGridView, encuesta As Estructuras.Encuesta)
        Dim save As New SaveFileDialog()
        save.Title = "Seleccione el destino..."
        save.Filter = "Libro de Excel (*.xlsx)|*.xlsx"
        save.OverwritePrompt = True
        'Aqui ponemos el nombre que tendra el documento de excel.

        If (save.ShowDialog() = Windows.Forms.DialogResult.OK) Then

            If (save.CheckPathExists = True) Then

                'Aqui creamos los objetos para llenar los datos y le asignamos los valores.
                Dim nuevaAplicacion As New Excel.Application
                Dim nuevoLibro As Excel.Workbook
                Dim nuevaHojaPregunta As Excel.Worksheet


                Try
                    nuevoLibro = nuevaAplicacion.Workbooks.Add
                    nuevaHojaPregunta = nuevoLibro.Worksheets.Add

                    'Aqui ponemos el nombre de la hoja de cálculo.
                    nuevaHojaPregunta.Name = "Matriz de Respuestas"


                    ' Columns are used by position: 0 is the answer string, 1 the date and 2 the
                    ' group, matching the header labels written later.
                    Dim dt As DataTable = encuesta.getRespuestasMasGrupo(rutacn)

                    Dim i As Integer = 0
                    For Each dr As DataRow In dt.Rows
                        ' Offset 4 puts the first response (i = 0) in row 4 below the three header
                        ' rows, and column 1 shows a 1-based sequence.
                        nuevaHojaPregunta.Cells(i + 4, 1) = i + 1
                        nuevaHojaPregunta.Cells(i + 4, 2) = dr(1).ToString
                        nuevaHojaPregunta.Cells(i + 4, 3) = dr(2).ToString
                        ' Each character of the answer string becomes its own cell: "ABD" fills
                        ' columns 4, 5 and 6. An empty string writes no answer cells but still
                        ' gets the borders below.
                        For j As Integer = 0 To (dr(0).ToString.Length - 1)
                            nuevaHojaPregunta.Cells(i + 4, j + 4) = dr(0).ToString.Chars(j).ToString
                        Next

                        ' Thin right borders on the first three columns separate the fixed fields
                        ' from the answer grid on every data row.
                        nuevaHojaPregunta.Cells(i + 4, 1).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        nuevaHojaPregunta.Cells(i + 4, 1).Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 0
                        nuevaHojaPregunta.Cells(i + 4, 1).Borders(Excel.XlBordersIndex.xlEdgeRight).TintAndShade = 0
                        nuevaHojaPregunta.Cells(i + 4, 1).Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                        '----------------------
                        nuevaHojaPregunta.Cells(i + 4, 2).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        nuevaHojaPregunta.Cells(i + 4, 2).Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 0
                        nuevaHojaPregunta.Cells(i + 4, 2).Borders(Excel.XlBordersIndex.xlEdgeRight).TintAndShade = 0
                        nuevaHojaPregunta.Cells(i + 4, 2).Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                        '------------------------
                        nuevaHojaPregunta.Cells(i + 4, 3).Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                        nuevaHojaPregunta.Cells(i + 4, 3).Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 0
                        nuevaHojaPregunta.Cells(i + 4, 3).Borders(Excel.XlBordersIndex.xlEdgeRight).TintAndShade = 0
                        nuevaHojaPregunta.Cells(i + 4, 3).Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin
                        i += 1
                    Next
                    ' Each topic row gives a title (0) and first (1) and last (2) question
                    ' numbers, shifted by 3 into columns. A topic spanning questions 1 to 5 merges
                    ' row 2 from column 4 to column 8, is labelled in column 4, and gets a right
                    ' border on column 8 down every data row.
                    Dim dt_temas As DataTable = ConexionDB.grupo_tema(encuesta.Id, rutacn)
                    i = 0
                    For Each dr As DataRow In dt_temas.Rows

                        With nuevaHojaPregunta
                            .Range(.Cells(2, CInt(dr(1)) + 3), .Cells(2, CInt(dr(2)) + 3)).MergeCells = True
                            .Cells(2, CInt(dr(1)) + 3) = CStr(dr(0))

                            ' j runs over the same rows the response loop filled, 4 to 3 plus the
                            ' response count, so topic borders stop at the last response.
                            For j As Integer = 1 To dt.Rows.Count
                                With .Cells(3 + j, CInt(dr(2)) + 3)

                                    .Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.XlLineStyle.xlContinuous
                                    .Borders(Excel.XlBordersIndex.xlEdgeRight).ColorIndex = 0
                                    .Borders(Excel.XlBordersIndex.xlEdgeRight).TintAndShade = 0
                                    .Borders(Excel.XlBordersIndex.xlEdgeRight).Weight = Excel.XlBorderWeight.xlThin

                                End With
                            Next

                            'centrar el titulo
                            .Cells(2, CInt(dr(1)) + 3).Font.Bold = True
                            .Cells(2, CInt(dr(1)) + 3).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Cells(2, CInt(dr(1)) + 3).Borders.LineStyle = Excel.XlLineStyle.xlContinuous

                            .Range(.Cells(3, CInt(dr(1)) + 3), .Cells(3, CInt(dr(2)) + 3)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        i += 1
                    Next

                    ' Row 3 numbers the questions 1 to Preguntas across columns 4 to 3+Preguntas,
                    ' under the topic headers on row 2.
                    For n As Integer = 0 To encuesta.Preguntas - 1
                        nuevaHojaPregunta.Cells(3, n + 4) = n + 1
                    Next

                    nuevaHojaPregunta.Cells(1, 1) = "Datos Encuesta"
                    nuevaHojaPregunta.Cells(1, 4) = "Preguntas y Temas"
                    nuevaHojaPregunta.Cells(2, 1) = "N°"
                    nuevaHojaPregunta.Cells(2, 2) = "Fecha"
                    nuevaHojaPregunta.Cells(2, 3) = "Grupo"

                    'Autosize
                    nuevaHojaPregunta.Columns.AutoFit()
                    'cabecera
                    With nuevaHojaPregunta
                        ' Inside this With, the inner Range is relative to A1:C1; because that
                        ' range starts at A1, it resolves to the same three cells.
                        With .Range(.Cells(1, 1), .Cells(1, 3))
                            'unir el tituloP
                            .Range(.Cells(1, 1), .Cells(1, 3)).MergeCells = True
                            .Interior.ColorIndex = 37
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        ' The title band spans one column per question; with 10 questions it
                        ' covers D1:M1.
                        With .Range(.Cells(1, 4), .Cells(1, 3 + encuesta.Preguntas))
                            'unir el tituloP
                            .MergeCells = True
                            .Interior.ColorIndex = 43
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        ' Rows 2 and 3 of each fixed column are merged so its label spans both
                        ' header rows.
                        With .Range(.Cells(2, 2), .Cells(3, 2))
                            'unir el tituloP
                            .MergeCells = True
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        With .Range(.Cells(2, 1), .Cells(3, 1))
                            'unir el tituloP
                            .MergeCells = True
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        With .Range(.Cells(2, 3), .Cells(3, 3))
                            'unir el tituloP
                            .MergeCells = True
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                        With .Range(.Cells(2, 3), .Cells(2, 3 + encuesta.Preguntas))
                            .EntireColumn.ColumnWidth = 3.3
                            .Font.Bold = True
                            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                            .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                        End With
                    End With
                    ' ActiveWorkbook is the workbook added above; the overwrite prompt was already
                    ' handled by the dialog.
                    nuevaAplicacion.ActiveWorkbook.SaveAs(save.FileName)
                    'cerrar libro
                    nuevaAplicacion.Workbooks.Close()

                    ' Quit runs before the message box, so Excel is closed while the user reads
                    ' the confirmation.
                    nuevaAplicacion.Quit()
                    Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

                    MsgBox("Datos exportados exitosamente.", MsgBoxStyle.Information, "Finalizado")

                    'cerrar excel
                    cerrarExcel()
                    ' Opens the saved file with whatever application the system associates with
                    ' .xlsx.
                    Process.Start(save.FileName)

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
                    MsgBox(ErrorToString())
                    Try
                        ' DisplayAlerts is turned off so Quit does not stop on a save prompt for
                        ' the unsaved workbook; any error while quitting is ignored.
                        nuevaAplicacion.DisplayAlerts = False
                        nuevaAplicacion.Quit()
                    Catch
                    End Try
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' cursos must have at least one row, because the filter is seeded from its first entry. With
    ''' course Ids 5 and 7 the filter becomes "IdCurso = '5' OR IdCurso = '7'".
    ''' </summary>
    Public Shared Function reportaCurso(tabla As Integer, rutacn As String, pruebas As DataTable, tipo As String, niv1 As String, niv2 As String, niv3 As String, asig As Long, tipoesh As Integer, id As String, cursos As DataTable) As DataTable
        Dim dt As DataTable = ConexionDB.getCursos(rutacn, pruebas, tipo, niv1, niv2, niv3, asig)
        Dim dt1 As New DataTable
        ' dt1 points to the same table as dt, so the RowFilter lands on that table's DefaultView;
        ' ToTable then copies only the matching rows into a new table.
        dt1 = dt
        Dim _filter As String = ""
        _filter = "IdCurso = '" & cursos(0)("IdCurso").ToString & "'"
        For i As Integer = 1 To cursos.Rows.Count - 1
            _filter = _filter & " OR IdCurso = '" & cursos(i)("IdCurso").ToString & "'"
        Next
        dt1.DefaultView.RowFilter = _filter
        dt = dt1.DefaultView.ToTable
        ' Sorting the caller's pruebas view by Fecha fixes the column order: tests Id 12 in March
        ' and Id 9 in January become columns "9" then "12". The sort stays on the caller's table
        ' after return.
        pruebas.DefaultView.Sort = "Fecha ASC"
        Dim dt2 As New DataTable
        dt2 = pruebas.DefaultView.ToTable
        For Each dr As DataRow In dt2.Rows
            ' Column names are test Ids, so a repeated Id would make Add throw a duplicate-name
            ' exception.
            dt.Columns.Add(dr("Id").ToString, GetType(Decimal))
        Next

        ' tabla 0 selects the summary routine; any other value selects the detail routine, which
        ' also gets tipoesh and id. The final False here and True in the Alcalde variants is the
        ' only argument that differs between the pairs.
        If tabla = 0 Then
            ConexionDB.histCursos(rutacn, tipo, dt, niv1, False)
        Else
            ConexionDB.histCursosDet(rutacn, tipo, dt, niv1, tipoesh, id, False)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Each clause pairs a course with the same client: courses 5 and 7 with client 3 give
    ''' "(IdCurso = '5' AND Cliente= '3') OR (IdCurso = '7' AND Cliente= '3')". Unlike reportaCurso,
    ''' the filter is built before the query.
    ''' </summary>
    Public Shared Function reportaCursoAlcalde(tabla As Integer, rutacn As String, pruebas As DataTable, tipo As String, niv1 As String, niv2 As String, niv3 As String, asig As Long, tipoesh As Integer, id As String, cursos As DataTable, cliente As Long) As DataTable
        Dim _filter As String = ""
        _filter = "(IdCurso = '" & cursos(0)("IdCurso").ToString & "' AND Cliente= '" & cliente & "')"
        For i As Integer = 1 To cursos.Rows.Count - 1
            _filter = _filter & " OR (IdCurso = '" & cursos(i)("IdCurso").ToString & "' AND Cliente= '" & cliente & "')"

        Next
        Dim dt As DataTable = ConexionDB.getCursosAlcalde(rutacn, pruebas, tipo, niv1, niv2, niv3, asig, cliente)
        Dim dt0 As New DataTable
        dt0 = dt
        dt0.DefaultView.RowFilter = _filter
        dt = dt0.DefaultView.ToTable
        ' As in reportaCurso, the caller's pruebas view is left sorted by Fecha ascending.
        pruebas.DefaultView.Sort = "Fecha ASC"
        Dim dt1 As New DataTable
        dt1 = pruebas.DefaultView.ToTable
        For Each dr As DataRow In dt1.Rows
            dt.Columns.Add(dr("Id"), GetType(Decimal))
        Next
        If tabla = 0 Then
            ConexionDB.histCursos(rutacn, tipo, dt, niv1, True)
        Else
            ConexionDB.histCursosDet(rutacn, tipo, dt, niv1, tipoesh, id, True)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' No course filter is applied here. Test columns follow whatever sort and filter
    ''' pruebas.DefaultView already has, so they come out in date order only if a sort such as Fecha
    ''' ASC was set before the call.
    ''' </summary>
    Public Shared Function reportaAlumno(tabla As Integer, rutacn As String, pruebas As DataTable, tipo As String, niv1 As String, niv2 As String, niv3 As String, asig As Long, tipoesh As Integer, id As String, curso As Long, nivel As Integer) As DataTable
        Dim dt As DataTable = ConexionDB.getAlumnos(rutacn, pruebas, tipo, niv1, niv2, niv3, asig, curso, nivel)
        Dim dt2 As DataTable = pruebas.DefaultView.ToTable
        For Each dr As DataRow In dt2.Rows
            dt.Columns.Add(dr("Id").ToString, GetType(Decimal))
        Next

        If tabla = 0 Then
            ' The same dispatch on tabla as the course reports; the detail routine also gets curso
            ' and nivel.
            ConexionDB.histAlumnos(rutacn, tipo, dt, False)
        Else
            ConexionDB.histAlumnosDet(rutacn, tipo, dt, tipoesh, id, curso, nivel, False)
        End If
        Return dt
    End Function
    Public Shared Function reportaAlumnoAlcalde(tabla As Integer, rutacn As String, pruebas As DataTable, tipo As String, niv1 As String, niv2 As String, niv3 As String, asig As Long, tipoesh As Integer, id As String, curso As Long, nivel As Integer, cliente As Long) As DataTable
        Dim dt As DataTable = ConexionDB.getAlumnosAlcalde(rutacn, pruebas, tipo, niv1, niv2, niv3, asig, curso, nivel, cliente)
        Dim dt1 As DataTable = pruebas.DefaultView.ToTable
        For Each dr As DataRow In dt1.Rows
            ' The Id is converted to Long before being used as the column name, so a non-numeric
            ' Id throws an invalid cast here instead of becoming a column.
            Dim idprueba As Long = dr("Id").ToString
            dt.Columns.Add(idprueba, GetType(Decimal))
        Next

        ' True marks the client-scoped run, matching the flag passed in reportaCursoAlcalde.
        If tabla = 0 Then
            ConexionDB.histAlumnos(rutacn, tipo, dt, True)
        Else
            ConexionDB.histAlumnosDet(rutacn, tipo, dt, tipoesh, id, curso, nivel, True)
        End If
        Return dt
    End Function
#End Region
End Class
