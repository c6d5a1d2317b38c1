' Builds count and percentage bar charts from the rows of a DataGridView. cargaChart sorts one
' numeric column into fixed score ranges, picked by the column's header text, and plots how many
' rows fall in each range. cargaChartESH plots a label column against a percentage column on a
' 0–100 axis. Both fill a DataTable first, then point the chart at it, set member names and axes,
' and call DataBind. The chart passed in needs an existing chart area; cargaChart also needs an
' existing series and legend.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Management
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports MySqlBackup
Imports System.Drawing.Printing
Imports System.Media


Partial Public Class Funciones
    ''' <summary>
    ''' The header text of column col chooses the scale. A header other than Nota, SIMCE, PSU or
    ''' PAES adds no rows, so the chart binds to an empty table and gets the "Distribución de
    ''' puntajes" title.
    ''' </summary>
    Public Shared Sub cargaChart(ByVal datos As DataGridView, ByVal col As Integer, ByRef chart As DataVisualization.Charting.Chart)
        ' ingresa a la tabla los datos para el rango
        Dim dt As New DataTable
        ' The range column takes the grid header's name so that XValueMember below can refer to it
        ' by the same text.
        dt.Columns.Add(datos.Columns(col).HeaderText)
        dt.Columns.Add("Número de alumnos")
        Select Case datos.Columns(col).HeaderText
            Case "Nota"
                'Generamos los 6 rangos
                For i As Integer = 1 To 6
                    dt.Rows.Add()
                    ' Labels run "1-2" through "6-7", each row starting at a count of zero.
                    dt(i - 1)(0) = i.ToString + "-" + (i + 1).ToString
                    dt(i - 1)(1) = 0
                Next
                'contamos los alumnos en cada rango
                For r As Integer = 0 To datos.RowCount - 1
                    ' Cases are tested in order and the first match wins, so each case only needs
                    ' an upper bound. For example, 4.5 fails < 2, < 3 and < 4, matches < 5, and is
                    ' counted in row 3 ("4-5"). Values under 1 land in the first range and 6 or
                    ' more in the last.
                    Select Case CDec(datos.Item(col, r).Value)
                        Case Is < 2
                            dt(0)(1) = CInt(dt(0)(1)) + 1
                        Case Is < 3
                            dt(1)(1) = CInt(dt(1)(1)) + 1
                        Case Is < 4
                            dt(2)(1) = CInt(dt(2)(1)) + 1
                        Case Is < 5
                            dt(3)(1) = CInt(dt(3)(1)) + 1
                        Case Is < 6
                            dt(4)(1) = CInt(dt(4)(1)) + 1
                        Case Else
                            dt(5)(1) = CInt(dt(5)(1)) + 1
                    End Select
                Next
            Case "SIMCE"
                'Generamos los 6 rangos
                For i As Integer = 1 To 6
                    dt.Rows.Add()
                    ' Width-40 ranges from 135: i = 3 gives 135 + 80 = 215 and 135 + 120 = 255, so
                    ' "215-255"; the last label is "335-375".
                    dt(i - 1)(0) = (135 + 40 * (i - 1)).ToString + "-" + (135 + 40 * i).ToString
                    dt(i - 1)(1) = 0
                Next
                'contamos los alumnos en cada rango
                For r As Integer = 0 To datos.RowCount - 1
                    ' A score of 300 fails every bound up to < 295, matches < 335 and goes to row
                    ' 4 ("295-335"). Scores below 135 still fall in row 0, and anything 335 or
                    ' above falls in row 5.
                    Select Case CDec(datos.Item(col, r).Value)
                        Case Is < 175
                            dt(0)(1) = CInt(dt(0)(1)) + 1
                        Case Is < 215
                            dt(1)(1) = CInt(dt(1)(1)) + 1
                        Case Is < 255
                            dt(2)(1) = CInt(dt(2)(1)) + 1
                        Case Is < 295
                            dt(3)(1) = CInt(dt(3)(1)) + 1
                        Case Is < 335
                            dt(4)(1) = CInt(dt(4)(1)) + 1
                        Case Else
                            dt(5)(1) = CInt(dt(5)(1)) + 1
                    End Select
                Next
            Case "PSU"
                'Generamos los 7 rangos
                For i As Integer = 1 To 7
                    dt.Rows.Add()
                    ' Width-100 ranges from 150, from "150-250" up to "750-850".
                    dt(i - 1)(0) = (150 + 100 * (i - 1)).ToString + "-" + (150 + 100 * i).ToString
                    dt(i - 1)(1) = 0
                Next
                'contamos los alumnos en cada rango
                For r As Integer = 0 To datos.RowCount - 1
                    ' Bounds match the labels above, so 620 is counted in row 4 ("550-650"), and
                    ' 750 or more goes to the last row.
                    Select Case CDec(datos.Item(col, r).Value)
                        Case Is < 250
                            dt(0)(1) = CInt(dt(0)(1)) + 1
                        Case Is < 350
                            dt(1)(1) = CInt(dt(1)(1)) + 1
                        Case Is < 450
                            dt(2)(1) = CInt(dt(2)(1)) + 1
                        Case Is < 550
                            dt(3)(1) = CInt(dt(3)(1)) + 1
                        Case Is < 650
                            dt(4)(1) = CInt(dt(4)(1)) + 1
                        Case Is < 750
                            dt(5)(1) = CInt(dt(5)(1)) + 1
                        Case Else
                            dt(6)(1) = CInt(dt(6)(1)) + 1
                    End Select
                Next
            Case "PAES"
                'Generamos los 9 rangos
                For i As Integer = 1 To 9
                    dt.Rows.Add()
                    ' Width-100 ranges from 100, from "100-200" up to "900-1000".
                    dt(i - 1)(0) = (100 + 100 * (i - 1)).ToString + "-" + (100 + 100 * i).ToString
                    dt(i - 1)(1) = 0
                Next
                'contamos los alumnos en cada rango
                For r As Integer = 0 To datos.RowCount - 1
                    ' For example, 850 matches < 900 and is counted in row 7 ("800-900"); 900 or
                    ' more goes to row 8.
                    Select Case CDec(datos.Item(col, r).Value)
                        Case Is < 200
                            dt(0)(1) = CInt(dt(0)(1)) + 1
                        Case Is < 300
                            dt(1)(1) = CInt(dt(1)(1)) + 1
                        Case Is < 400
                            dt(2)(1) = CInt(dt(2)(1)) + 1
                        Case Is < 500
                            dt(3)(1) = CInt(dt(3)(1)) + 1
                        Case Is < 600
                            dt(4)(1) = CInt(dt(4)(1)) + 1
                        Case Is < 700
                            dt(5)(1) = CInt(dt(5)(1)) + 1
                        Case Is < 800
                            dt(6)(1) = CInt(dt(6)(1)) + 1
                        Case Is < 900
                            dt(7)(1) = CInt(dt(7)(1)) + 1
                        Case Else
                            dt(8)(1) = CInt(dt(8)(1)) + 1
                    End Select
                Next
        End Select
        'Establecemos titulo
        chart.Titles.Clear()
        ' Only a Nota column gets the grades title; every other header, recognised or not, gets
        ' the scores title.
        If datos.Columns(col).HeaderText = "Nota" Then
            chart.Titles.Add("Distribución de notas")
        Else
            chart.Titles.Add("Distribución de puntajes")
        End If
        'cargamos al chart
        chart.DataSource = dt
        chart.Series(0).XValueMember = datos.Columns(col).HeaderText
        chart.Series(0).YValueMembers = "Número de alumnos"
        chart.ChartAreas(0).Area3DStyle.Enable3D = True
        chart.ChartAreas(0).AxisX.Interval = 1
        ' A fixed interval of 1 keeps every range label visible on the X axis instead of letting
        ' the chart skip some.
        chart.ChartAreas(0).AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount
        chart.DataBind()
        chart.Series(0).ChartType = DataVisualization.Charting.SeriesChartType.RangeColumn
        chart.Series(0).LegendText = "Número de Alumnos"
        ' With only one series the legend is turned off.
        chart.Legends(0).Enabled = False
    End Sub
    ''' <summary>
    ''' Takes labels from grid column 1 and values from grid column 4. Each value must convert to
    ''' Decimal because the second table column is typed.
    ''' </summary>
    Public Shared Sub cargaChartESH(ByVal datos As DataGridView, ByRef chart As DataVisualization.Charting.Chart)
        Dim tabla As New DataTable()
        tabla.Columns.Add(datos.Columns(1).HeaderText, GetType(String))
        tabla.Columns.Add("B", GetType(Decimal))
        For Each Row As DataGridViewRow In datos.Rows
            tabla.Rows.Add()
            ' Table rows are added one per grid row in grid order, so Row.Index addresses the row
            ' just added.
            tabla(Row.Index)(0) = Row.Cells(1).Value
            tabla(Row.Index)(1) = Row.Cells(4).Value
        Next
        chart.Titles.Clear()

        chart.Titles.Add("Análisis Porcentual de " & datos.Columns(1).HeaderText)
        chart.Titles(0).Font = New System.Drawing.Font("Cambria", 14, FontStyle.Bold)

        chart.DataSource = tabla
        ' Existing series are removed and rebuilt from the table columns after the first. With two
        ' columns the loop runs once and makes a single series named "B".
        chart.Series.Clear()

        For i As Integer = 1 To tabla.Columns.Count - 1
            chart.Series.Add(tabla.Columns(i).ColumnName)
            chart.Series(i - 1).XValueMember = tabla.Columns(0).ColumnName
            chart.Series(i - 1).YValueMembers = tabla.Columns(i).ColumnName
            chart.Series(i - 1).ChartType = DataVisualization.Charting.SeriesChartType.RangeColumn
            chart.Series(i - 1).LegendText = "Rendimiento (%)"
        Next
        chart.ChartAreas(0).Area3DStyle.Enable3D = False
        chart.ChartAreas(0).AxisX.Interval = 1
        chart.ChartAreas(0).AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount
        ' The Y axis is fixed to 0–100 because the plotted values are percentages.
        chart.ChartAreas(0).AxisY.Minimum = 0
        chart.ChartAreas(0).AxisY.Maximum = 100
        chart.ChartAreas(0).AxisY.Title = "Rendimiento [%]"
        ' The only series is hidden from the legend.
        chart.Series(0).IsVisibleInLegend = False
        ' Binding comes last so the rebuilt series and their member names are in place when the
        ' table is read.
        chart.DataBind()
    End Sub
End Class
