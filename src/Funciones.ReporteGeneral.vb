' Exports a test's student results through a save dialog, either to an Excel workbook driven over
' COM interop or to a fixed-width text file. Each routine asks for a destination first and does
' nothing if the dialog is cancelled. The Excel routines lay students out one per row from row 3
' down, with a two-row header above and one column per question. The full Excel export reads the
' answer key with prueba.loadPauta to turn each answered letter into a score, while the basic
' exports copy letters or numeric codes straight from the student data. After a successful save
' each routine opens the file with its associated application.
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Management
Imports System.IO
Imports System.Text
Imports Excel = Microsoft.Office.Interop.Excel
Imports MySql.Data.MySqlClient
Partial Public Class Funciones


    ''' <summary>
    ''' Fills two sheets from the grid: Matriz de Respuestas gets the raw answer letters and
    ''' Puntajes gets the score each letter earns on the student's form. Grid cell 0 is written as
    ''' the name, cell 1 as the form number and cell 2 as the answer string, one character per
    ''' question, along with the named Rut and Curso1 columns.
    ''' </summary>
    Public Shared Sub ReporteGeneralExcel(ByVal rutacn As String, ByVal dgv As DataGridView, ByVal prueba As Estructuras.Prueba)
        Dim saveFileDialog As New SaveFileDialog()
        saveFileDialog.Title = "Seleccione el destino..."
        saveFileDialog.Filter = "Libro de Excel (*.xlsx)|*.xlsx"
        saveFileDialog.OverwritePrompt = True
        If saveFileDialog.ShowDialog() = DialogResult.OK Then
            If saveFileDialog.CheckPathExists Then

                Dim oWB As Excel.Workbook
                Dim oWS1, oWS2 As Excel.Worksheet
                Dim oXL As Excel.Application
                ' The Excel instance is created before the Try so the Catch can still reach it to
                ' quit.
                oXL = New Excel.Application
                Try
                    oWB = oXL.Workbooks.Add

                    ' Each Add with no position inserts the new sheet before the active one and
                    ' makes it active, so Puntajes, added second, ends up ahead of Matriz de
                    ' Respuestas.
                    oWS2 = CType(oWB.Worksheets.Add(, , , ), Excel.Worksheet)
                    oWS2.Name = "Matriz de Respuestas"
                    oWS1 = CType(oWB.Worksheets.Add(, , , ), Excel.Worksheet)
                    oWS1.Name = "Puntajes"

                    ' There is one pauta table per form, indexed by form number minus one. Each
                    ' row is a question, and each column, named by an upper-case answer letter,
                    ' holds that answer's score.
                    Dim TBCur As DataTable() = prueba.loadPauta(rutacn)

                    ' Grid row 0 lands on sheet row 3, leaving rows 1 and 2 for the headers.
                    For Each fila As DataGridViewRow In dgv.Rows
                        oWS1.Cells(fila.Index + 3, 1) = fila.Cells("Rut").Value.ToString
                        oWS2.Cells(fila.Index + 3, 1) = fila.Cells("Rut").Value.ToString

                        oWS1.Cells(fila.Index + 3, 2) = fila.Cells(0).Value
                        oWS2.Cells(fila.Index + 3, 2) = fila.Cells(0).Value

                        oWS1.Cells(fila.Index + 3, 3) = fila.Cells(1).Value
                        oWS2.Cells(fila.Index + 3, 3) = fila.Cells(1).Value

                        oWS1.Cells(fila.Index + 3, 4) = fila.Cells("Curso1").Value
                        oWS2.Cells(fila.Index + 3, 4) = fila.Cells("Curso1").Value
                        ' Question n (zero based) goes to column n + 5, after the four student
                        ' columns. The loop runs over the answer string, so a short string leaves
                        ' trailing cells empty.
                        For fila_preguntas As Integer = 0 To fila.Cells(2).Value.ToString.Length - 1

                            oWS2.Cells.Item(fila.Index + 3, fila_preguntas + 5) = fila.Cells(2).Value.ToString()(fila_preguntas).ToString()
                            Try
                                ' Example: form 2 with answer "b" on the first question reads
                                ' TBCur(1), row 0, column "B". Lowercase letters match because of
                                ' StrConv.
                                oWS1.Cells.Item(fila.Index + 3, fila_preguntas + 5) = TBCur(CInt(fila.Cells(1).Value) - 1).AsEnumerable().ElementAtOrDefault(fila_preguntas).Item(StrConv(fila.Cells(2).Value.ToString()(fila_preguntas), VbStrConv.Uppercase)).ToString()
                            Catch ex As Exception
                                ' Any lookup failure scores 0. This covers a character with no
                                ' matching column (a blank or unknown letter), a question beyond
                                ' the table's rows (ElementAtOrDefault yields Nothing) and a form
                                ' number with no table.
                                oWS1.Cells.Item(fila.Index + 3, fila_preguntas + 5) = 0
                            End Try

                        Next
                    Next

                    ' Question numbers in the header follow the first form's table, so all forms
                    ' are assumed to have that many questions.
                    For i As Integer = 0 To TBCur(0).Rows.Count - 1
                        oWS2.Cells.Item(2, i + 5) = i + 1
                        oWS1.Cells.Item(2, i + 5) = i + 1
                    Next
                    oWS1.Cells.Item(2, 1) = "Rut"
                    oWS2.Cells.Item(2, 1) = "Rut"
                    oWS1.Cells.Item(2, 2) = "Nombre"
                    oWS2.Cells.Item(2, 2) = "Nombre"
                    oWS1.Cells.Item(2, 3) = "Forma"
                    oWS2.Cells.Item(2, 3) = "Forma"
                    oWS1.Cells.Item(2, 4) = "Curso"
                    oWS2.Cells.Item(2, 4) = "Curso"
                    oWS1.Cells.Item(1, 1) = "Alumno"
                    oWS2.Cells.Item(1, 1) = "Alumno"

                    oWS1.Cells.Item(1, 5) = "Pregunta"
                    oWS2.Cells.Item(1, 5) = "Pregunta"

                    oWS2.Columns.AutoFit()
                    oWS1.Columns.AutoFit()

                    Dim xlHoja As Excel.Worksheet

                    xlHoja = oWS1

                    ' Header rows span columns 1 to 4 + question count; with 40 questions that is
                    ' column 44.
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).Font.Bold = True
                    ' Rows 1 and 2 get different palette colours so the group row stands apart
                    ' from the column titles.
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 4 + TBCur(0).Rows.Count)).Interior.ColorIndex = 37
                    xlHoja.Range(xlHoja.Cells(2, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).Interior.ColorIndex = 35

                    ' Row 1 merges into two labels: Alumno over the student columns and Pregunta
                    ' over all question columns.
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 4)).MergeCells = True
                    xlHoja.Range(xlHoja.Cells(1, 5), xlHoja.Cells(1, 4 + TBCur(0).Rows.Count)).MergeCells = True

                    ' Borders reach row dgv.Rows.Count + 2 because data starts at row 3.
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(dgv.Rows.Count + 2, 4 + TBCur(0).Rows.Count)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    xlHoja.Range(xlHoja.Cells(3, 3), xlHoja.Cells(dgv.Rows.Count + 2, 4 + TBCur(0).Rows.Count)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                    ' This is set after AutoFit so the narrow width overrides it for every
                    ' question column, keeping one-character answers compact.
                    xlHoja.Range(xlHoja.Cells(3, 5), xlHoja.Cells(3, 4 + TBCur(0).Rows.Count)).EntireColumn.ColumnWidth = 3.3

                    ' The same formatting is applied to the second sheet, which has the identical
                    ' layout.
                    xlHoja = oWS2

                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).Font.Bold = True
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 4 + TBCur(0).Rows.Count)).Interior.ColorIndex = 37
                    xlHoja.Range(xlHoja.Cells(2, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).Interior.ColorIndex = 35

                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 4)).MergeCells = True
                    xlHoja.Range(xlHoja.Cells(1, 5), xlHoja.Cells(1, 4 + TBCur(0).Rows.Count)).MergeCells = True

                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(dgv.Rows.Count + 2, 4 + TBCur(0).Rows.Count)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 4 + TBCur(0).Rows.Count)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    xlHoja.Range(xlHoja.Cells(3, 3), xlHoja.Cells(dgv.Rows.Count + 2, 4 + TBCur(0).Rows.Count)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                    xlHoja.Range(xlHoja.Cells(3, 5), xlHoja.Cells(3, 4 + TBCur(0).Rows.Count)).EntireColumn.ColumnWidth = 3.3

                    ' Saves to the chosen path, then closes and quits so the Excel process does
                    ' not stay open.
                    oXL.ActiveWorkbook.SaveAs(saveFileDialog.FileName)
                    oXL.Workbooks.Close()
                    oXL.Quit()
                    Cursor.Current = Cursors.Default

                    MsgBox("Datos exportados exitosamente.", MsgBoxStyle.Information, "Finalizado")
                    Funciones.cerrarExcel()
                    ' Opens the saved workbook with the application associated with .xlsx.
                    Process.Start(saveFileDialog.FileName)
                Catch ex As Exception
                    Try
                        ' Alerts are turned off so Quit does not stop on a save prompt for the
                        ' unsaved workbook. Failures while quitting are swallowed so the original
                        ' error is still reported.
                        oXL.DisplayAlerts = False
                        oXL.Quit()
                    Catch
                    End Try
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
                    ' Also shows the Visual Basic runtime's message for the current Err number.
                    MsgBox(ErrorToString, MsgBoxStyle.OkOnly)
                End Try

            End If
        End If


    End Sub
    ''' <summary>
    ''' Single-sheet version driven by a DataTable with Rut, Nombre, Curso and Respuesta columns. It
    ''' writes raw answer letters only and needs no answer key, so question columns start at 4.
    ''' </summary>
    Public Shared Sub ReporteGeneralExcelBasico(ByVal rutacn As String, ByVal dataAlumnos As DataTable, ByVal prueba As Estructuras.Prueba)
        Dim saveFileDialog As New SaveFileDialog()
        saveFileDialog.Title = "Seleccione el destino..."
        saveFileDialog.Filter = "Libro de Excel (*.xlsx)|*.xlsx"
        saveFileDialog.OverwritePrompt = True
        If saveFileDialog.ShowDialog() = DialogResult.OK Then
            If saveFileDialog.CheckPathExists Then

                Dim oWB As Excel.Workbook
                Dim oWS2 As Excel.Worksheet
                Dim oXL As Excel.Application
                oXL = New Excel.Application
                Try
                    oWB = oXL.Workbooks.Add

                    oWS2 = CType(oWB.Worksheets.Add(, , , ), Excel.Worksheet)
                    oWS2.Name = "Matriz de Respuestas"

                    For fila As Integer = 0 To dataAlumnos.Rows.Count - 1

                        oWS2.Cells(fila + 3, 1) = dataAlumnos.Rows(fila)("Rut").ToString

                        oWS2.Cells(fila + 3, 2) = dataAlumnos.Rows(fila)("Nombre").ToString

                        oWS2.Cells(fila + 3, 3) = dataAlumnos.Rows(fila)("Curso").ToString


                        ' Answer character n goes to column n + 4.
                        For fila_preguntas As Integer = 0 To dataAlumnos.Rows(fila)("Respuesta").ToString.Length - 1
                            oWS2.Cells.Item(fila + 3, fila_preguntas + 4) = dataAlumnos.Rows(fila)("Respuesta").ToString()(fila_preguntas).ToString()
                        Next
                    Next

                    ' Header numbering and the formatted width come from prueba.pregc, not from
                    ' the length of the answer strings.
                    For i As Integer = 0 To prueba.pregc - 1
                        oWS2.Cells.Item(2, i + 4) = i + 1
                    Next

                    oWS2.Cells.Item(2, 1) = "Rut"
                    oWS2.Cells.Item(2, 2) = "Nombre"
                    oWS2.Cells.Item(2, 3) = "Curso"
                    oWS2.Cells.Item(1, 1) = "Alumno"

                    oWS2.Cells.Item(1, 4) = "Pregunta"

                    oWS2.Columns.AutoFit()

                    Dim xlHoja As Excel.Worksheet

                    xlHoja = oWS2

                    ' The formatted width is 3 + pregc columns; with 30 questions the last column
                    ' is 33.
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 3 + prueba.pregc)).Font.Bold = True
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 3 + prueba.pregc)).Interior.ColorIndex = 37
                    xlHoja.Range(xlHoja.Cells(2, 1), xlHoja.Cells(2, 3 + prueba.pregc)).Interior.ColorIndex = 35

                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(1, 3)).MergeCells = True
                    xlHoja.Range(xlHoja.Cells(1, 4), xlHoja.Cells(1, 3 + prueba.pregc)).MergeCells = True

                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(dataAlumnos.Rows.Count + 2, 3 + prueba.pregc)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                    xlHoja.Range(xlHoja.Cells(1, 1), xlHoja.Cells(2, 3 + prueba.pregc)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                    xlHoja.Range(xlHoja.Cells(3, 3), xlHoja.Cells(dataAlumnos.Rows.Count + 2, 3 + prueba.pregc)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                    xlHoja.Range(xlHoja.Cells(3, 4), xlHoja.Cells(3, 3 + prueba.pregc)).EntireColumn.ColumnWidth = 3.3

                    oXL.ActiveWorkbook.SaveAs(saveFileDialog.FileName)
                    oXL.Workbooks.Close()
                    oXL.Quit()
                    Cursor.Current = Cursors.Default

                    MsgBox("Datos exportados exitosamente.", MsgBoxStyle.Information, "Finalizado")
                    Funciones.cerrarExcel()
                    Process.Start(saveFileDialog.FileName)
                Catch ex As Exception
                    Try
                        oXL.DisplayAlerts = False
                        oXL.Quit()
                    Catch
                    End Try
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
                    MsgBox(ErrorToString, MsgBoxStyle.OkOnly)
                End Try

            End If
        End If


    End Sub
    ''' <summary>
    ''' Writes one tab-separated line per student with fixed-width Rut, name and course fields,
    ''' followed by a numeric code per answer.
    ''' </summary>
    Public Shared Sub ReporteGeneralTXTBasico(ByVal rutacn As String, ByVal dataAlumnos As DataTable, ByVal prueba As Estructuras.Prueba)
        Dim saveFileDialog As New SaveFileDialog()
        saveFileDialog.Title = "Seleccione el destino..."
        saveFileDialog.Filter = "Texto(*.txt)|*.txt"
        saveFileDialog.OverwritePrompt = True
        If saveFileDialog.ShowDialog() = DialogResult.OK Then
            If saveFileDialog.CheckPathExists Then
                Try
                    Dim archivo As Stream
                    archivo = File.Create(saveFileDialog.FileName)
                    ' A StreamWriter with Encoding.UTF8 writes a byte order mark at the start of
                    ' the file.
                    Dim cssw As New StreamWriter(archivo, Encoding.UTF8)

                    Dim salida_fila As String = ""
                    Dim Rut As String = ""
                    Dim NomComp As String = ""
                    Dim Curso As String = ""
                    Dim datosalida As String = ""
                    For fila_ As Integer = 0 To dataAlumnos.Rows.Count - 1
                        ' Padding and then Left fixes each field's width: Rut to 21 characters and
                        ' the name to 40, cutting longer values. For example, "12345678-9" becomes
                        ' itself plus 11 spaces.
                        Rut = dataAlumnos.Rows(fila_)("Rut").ToString + "                     "
                        NomComp = dataAlumnos.Rows(fila_)("Nombre").ToString + "                                        "
                        ' The course field is always 11 blanks; the data's Curso column is not
                        ' read.
                        Curso = "                       "
                        Rut = Left(Rut, 21)
                        NomComp = Left(NomComp, 40)
                        Curso = Left(Curso, 11)
                        salida_fila = ""
                        For fila_preguntas As Integer = 0 To dataAlumnos.Rows(fila_)("Respuesta").ToString.Length - 1
                            Dim res_pregunta As Integer = 0
                            ' Letters a to i, in either case, become 1 to 9, and anything else,
                            ' including blanks or dashes, becomes 0. Example: "aC-" yields tab 1
                            ' tab 3 tab 0.
                            Select Case dataAlumnos.Rows(fila_)("Respuesta").ToString()(fila_preguntas).ToString
                                Case "a", "A"
                                    res_pregunta = 1
                                Case "b", "B"
                                    res_pregunta = 2
                                Case "c", "C"
                                    res_pregunta = 3
                                Case "d", "D"
                                    res_pregunta = 4
                                Case "e", "E"
                                    res_pregunta = 5
                                Case "f", "F"
                                    res_pregunta = 6
                                Case "g", "G"
                                    res_pregunta = 7
                                Case "h", "H"
                                    res_pregunta = 8
                                Case "i", "I"
                                    res_pregunta = 9
                                Case Else
                                    res_pregunta = 0
                            End Select

                            salida_fila = salida_fila + vbTab + res_pregunta.ToString
                        Next
                        salida_fila = salida_fila + vbNewLine
                        ' All lines are built in memory and written once, and WriteLine adds one
                        ' more line break after the last row's own.
                        datosalida = datosalida + Rut + vbTab + NomComp + vbTab + Curso + salida_fila
                    Next

                    cssw.WriteLine(datosalida)
                    ' Closing flushes the writer and the underlying file stream.
                    cssw.Close()
                    MsgBox("Datos exportados exitosamente.", MsgBoxStyle.Information, "Finalizado")

                    Process.Start(saveFileDialog.FileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
                    MsgBox(ErrorToString, MsgBoxStyle.OkOnly)
                End Try

            End If
        End If
    End Sub


End Class
