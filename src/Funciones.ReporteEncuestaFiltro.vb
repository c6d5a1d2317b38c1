' Exports a filtered survey answer matrix to a new Excel workbook at a path the user picks in a
' save dialog. Answer rows come from encuesta.getRespuestasMasGrupoFiltro and are written from
' sheet row 4 down: a sequence number, two data columns, then one answer character per column.
' Theme headers from ConexionDB.grupo_tema are merged over their question columns in row 2, and
' row 3 numbers the questions. After formatting, the workbook is saved, Excel is quit, cerrarExcel
' is called and the file is opened; on any exception Excel is quit without prompts and the error
' is shown.
Imports System.Drawing.Imaging
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop

Partial Public Class Funciones

    ''' <summary>
    ''' rutacn is passed to both data queries, while grupos and fecha only narrow the answer rows.
    ''' </summary>
    Public Shared Sub ReporteGeneralEncuestaFiltroExcel(ByVal rutacn As String, ByVal dgv As DataGridView, ByVal encuesta As Estructuras.Encuesta, ByVal grupos As String, fecha As Date)

        Dim sf As New SaveFileDialog

        With sf
            .Title = "Seleccione el destino..."
            .Filter = "Libro de Excel (*.xlsx)|*.xlsx"
            .OverwritePrompt = True

            ' Cancelling the dialog exits without starting Excel.
            If .ShowDialog = Windows.Forms.DialogResult.OK Then

                If .CheckPathExists Then
                    ' Excel is started outside the Try so the Catch block can still reach it and
                    ' quit it.
                    Dim xlApp As New Excel.Application

                    Try

                        Dim libro As Excel.Workbook = xlApp.Workbooks.Add()
                        ' The added sheet becomes the one all cells below are written to.
                        Dim hoja As Excel.Worksheet = libro.Worksheets.Add()
                        hoja.Name = "Matriz de Respuestas"

                        '--------------------------------------------------------------------
                        Dim dt As DataTable = encuesta.getRespuestasMasGrupoFiltro(rutacn, grupos, fecha)


                        ' cont is the zero-based answer index and rows 1 to 3 hold headers, so the
                        ' sheet row is cont + 4 and the shown number is cont + 1; the third answer
                        ' lands on row 6 numbered 3.
                        Dim cont As Integer = 0
                        For Each dr As DataRow In dt.Rows
                            hoja.Cells(cont + 4, 1) = cont + 1
                            hoja.Cells(cont + 4, 2) = dr.Item(1).ToString
                            hoja.Cells(cont + 4, 3) = dr.Item(2).ToString

                            ' Column 0 holds the answers as one string with one character per
                            ' question: character i goes to column i + 4, so "ABC" fills D, E and
                            ' F. An empty string leaves the answer cells blank.
                            For i As Integer = 0 To dr.Item(0).ToString.Length - 1
                                hoja.Cells(cont + 4, i + 4) = dr.Item(0).ToString.Chars(i).ToString
                            Next


                            'Se da color a los bordes de las celdas(Gris)
                            With hoja.Cells(cont + 4, 1).Borders(Excel.XlBordersIndex.xlEdgeRight)
                                ' Thin right borders on columns 1 to 3 divide the data columns
                                ' from each other and from the answers.
                                .LineStyle = Excel.XlLineStyle.xlContinuous
                                .ColorIndex = 0
                                .TintAndShade = 0
                                .Weight = Excel.XlBorderWeight.xlThin
                            End With

                            With hoja.Cells(cont + 4, 2).Borders(Excel.XlBordersIndex.xlEdgeRight)
                                .LineStyle = Excel.XlLineStyle.xlContinuous
                                .ColorIndex = 0
                                .TintAndShade = 0
                                .Weight = Excel.XlBorderWeight.xlThin
                            End With

                            With hoja.Cells(cont + 4, 3).Borders(Excel.XlBordersIndex.xlEdgeRight)
                                .LineStyle = Excel.XlLineStyle.xlContinuous
                                .ColorIndex = 0
                                .TintAndShade = 0
                                .Weight = Excel.XlBorderWeight.xlThin
                            End With

                            cont += 1
                        Next

                        ' Each theme row gives a title in column 0 and first and last question
                        ' numbers in columns 1 and 2; adding 3 maps question n to column n + 3, so
                        ' questions 1 to 5 span D to H.
                        Dim dt_s As DataTable = ConexionDB.grupo_tema(encuesta.Id, rutacn)
                        Dim cont2 As Integer = 0
                        For Each dr_s As DataRow In dt_s.Rows
                            With hoja
                                .Range(.Cells(2, CInt(dr_s(1)) + 3), .Cells(2, CInt(dr_s(2)) + 3)).MergeCells = True
                                .Cells(2, CInt(dr_s(1)) + 3) = CStr(dr_s(0))

                                'Se da color a los bordes de las celdas(Gris)
                                For j As Integer = 1 To dt.Rows.Count
                                    ' For every answer row (rows 4 to 3 + row count), a right
                                    ' border on the theme's last question column draws the
                                    ' vertical line between themes.
                                    With .Cells(3 + j, CInt(dr_s(2)) + 3).Borders(Excel.XlBordersIndex.xlEdgeRight)
                                        .LineStyle = Excel.XlLineStyle.xlContinuous
                                        .ColorIndex = 0
                                        .TintAndShade = 0
                                        .Weight = Excel.XlBorderWeight.xlThin
                                    End With

                                Next

                                .Cells(2, CInt(dr_s(1)) + 3).Font.Bold = True
                                .Cells(2, CInt(dr_s(1)) + 3).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Cells(2, CInt(dr_s(1)) + 3).Borders.LineStyle = Excel.XlLineStyle.xlContinuous

                                'Se da color a los bordes de las celdas(Gris)
                                .Range(.Cells(3, CInt(dr_s(1)) + 3), .Cells(3, CInt(dr_s(2)) + 3)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous

                            End With
                            cont2 += 1
                        Next

                        ' Question numbers 1 to Preguntas go in row 3 from column 4, the same
                        ' columns the answer characters use.
                        For i As Integer = 0 To encuesta.Preguntas - 1
                            hoja.Cells(3, i + 4) = i + 1
                        Next

                        hoja.Cells(1, 1) = "Datos Encuesta"
                        hoja.Cells(1, 4) = "Preguntas y Temas"
                        hoja.Cells(2, 1) = "N°"
                        hoja.Cells(2, 2) = "Fecha"
                        hoja.Cells(2, 3) = "Grupo"

                        ' AutoFit runs before the width set further down, so the columns included
                        ' in that range end at 3.3 regardless.
                        hoja.Columns.AutoFit()

                        With hoja
                            With .Range(.Cells(1, 1), .Cells(1, 3))
                                ' Range called on a Range is relative to it, so cells (1,1) to
                                ' (1,3) here are still A1:C1.
                                .Range(.Cells(1, 1), .Cells(1, 3)).MergeCells = True
                                .Interior.ColorIndex = 37
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                            ' The title spans column 4 to 3 + Preguntas; with 20 questions that is
                            ' D1:W1.
                            With .Range(.Cells(1, 4), .Cells(1, 3 + encuesta.Preguntas))
                                .MergeCells = True
                                .Interior.ColorIndex = 43
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                            ' Rows 2 and 3 are merged for the N°, Fecha and Grupo labels, because
                            ' row 3 is used for question numbers only in the answer columns.
                            With .Range(.Cells(2, 2), .Cells(3, 2))
                                .MergeCells = True
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                            With .Range(.Cells(2, 1), .Cells(3, 1))
                                .MergeCells = True
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                            With .Range(.Cells(2, 3), .Cells(3, 3))
                                .MergeCells = True
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                            With .Range(.Cells(2, 3), .Cells(2, 3 + encuesta.Preguntas))
                                ' The range starts at column 3, so the Grupo column also gets
                                ' width 3.3 along with every question column.
                                .EntireColumn.ColumnWidth = 3.3
                                .Font.Bold = True
                                .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                                .Borders.LineStyle = Excel.XlLineStyle.xlContinuous
                            End With

                        End With


                        ' The one workbook added is the active one; FileName is read from the
                        ' dialog through the outer With.
                        xlApp.ActiveWorkbook.SaveAs(.FileName)  'GUARDO LA PLANTILLA COMO UN NUEVO DOCUMENTO
                        xlApp.Workbooks.Close()  'CIERRO EL LIBRO
                        xlApp.Quit()             'SALGO DE EXCEL


                        Cursor.Current = Cursors.Default
                        MsgBox("Datos exportados exitosamente.", MsgBoxStyle.Information, "Finalizado")
                        cerrarExcel()
                        ' Opens the saved file with the program the system associates with .xlsx.
                        Process.Start(.FileName)

                    Catch ex As Exception
                        ' Quitting is wrapped in its own Try so a failure there does not hide the
                        ' original error; DisplayAlerts is turned off first so Excel does not ask
                        ' to save.
                        Try
                            xlApp.DisplayAlerts = False
                            xlApp.Quit()
                        Catch
                        End Try
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Error al exportar a Excel")
                        MsgBox(ErrorToString)

                    End Try

                End If
            End If
        End With
    End Sub


End Class
