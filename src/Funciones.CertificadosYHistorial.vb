Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Windows.Forms.DataVisualization.Charting


Partial Public Class Funciones

    ''' <summary>
    ''' Builds a line chart whose X categories are the source columns 1 onward that are flagged in
    ''' checked, each labelled from labels at the same index minus one, with one series per source
    ''' row. Source rows and columns are swapped into data2 first, so each source row becomes a
    ''' Decimal column that is bound as its own series.
    ''' </summary>
    Public Shared Sub cargaChartHist(ByRef chart As _
        DataVisualization.Charting.Chart, data As DataTable, _
        labels() As String, rango As Integer, titulo As String, _
        [checked]() As Boolean, alumno() As Boolean)
        Dim data2 As New DataTable
        data2.Columns.Add("Prueba", GetType(String))
        For Each row As DataRow In data.Rows
            ' Each column name is the row's first cell, trimmed, with commas removed; two rows
            ' giving the same name make Columns.Add throw.
            data2.Columns.Add(Trim(row.Item(0).ToString).Replace(",", ""), GetType(Decimal))
        Next

        ' carry counts the skipped columns so kept columns fill data2 rows without gaps; with
        ' checked = {True, False, True}, column 1 goes to row 0, column 2 is skipped (carry = 1),
        ' and column 3 goes to row 3 - 1 - 1 = 1.
        Dim carry As Integer = 0
        For i As Integer = 1 To data.Columns.Count - 1
            If [checked](i - 1) Then
                data2.Rows.Add()
                data2(i - carry - 1)(0) = labels(i - 1)
                For f As Integer = 0 To (data.Rows.Count - 1)
                    data2(i - carry - 1)(f + 1) = data(f)(i)
                Next
            Else
                carry += 1
            End If
        Next

        chart.Titles.Clear()
        chart.Titles.Add(titulo)
        chart.Titles(0).Font = New System.Drawing.Font("Cambria", 14, System.Drawing.FontStyle.Bold)

        ' This minimum stays in effect only when rango is not 0 to 3, because each of those cases
        ' sets its own minimum.
        chart.ChartAreas(0).AxisY.Minimum = 1

        chart.DataSource = data2

        chart.Series.Clear()
        For j As Integer = 1 To data2.Columns.Count - 1

            ' The series name uses the same trim and comma removal as the data2 column name, so
            ' the lookup by name on the Enabled line finds this series.
            chart.Series.Add(Trim(data2.Columns(j).ColumnName).Replace(",", ""))
            chart.Series(j - 1).YValuesPerPoint = data.Columns.Count - 1

            chart.Series(j - 1).XValueMember = data2.Columns(0).ColumnName
            chart.Series(j - 1).YValueMembers = data2.Columns(j).ColumnName
            chart.Series(j - 1).ChartType = DataVisualization.Charting.SeriesChartType.Line
            chart.Series(j - 1).MarkerStyle = DataVisualization.Charting.MarkerStyle.Circle

            chart.Series(j - 1).LegendText = data2.Columns(j).ColumnName
            ' Visibility from alumno is applied only when the source's first column is named
            ' Nombre, with alumno indexed by series position.
            If data.Columns(0).ColumnName = "Nombre" Then
                Try
                    ' Any exception, such as alumno being shorter than the number of series, is
                    ' ignored and leaves the series enabled.
                    chart.Series(Trim(data2.Columns(j).ColumnName).Replace(",", "")).Enabled = alumno(j - 1)
                Catch ex As Exception

                End Try
            End If
        Next

        chart.ChartAreas(0).Area3DStyle.Enable3D = False
        chart.ChartAreas(0).BackColor = Color.White

        ' rango picks a fixed Y scale; for example, case 1 spans 150 to 850 in steps of 50, giving
        ' 14 gridline intervals.
        Select Case rango
            Case 0
                chart.ChartAreas(0).AxisY.Maximum = 7
                chart.ChartAreas(0).AxisY.Minimum = 1
                chart.ChartAreas(0).AxisY.Interval = 1
            Case 1
                chart.ChartAreas(0).AxisY.Maximum = 850
                chart.ChartAreas(0).AxisY.Minimum = 150
                chart.ChartAreas(0).AxisY.Interval = 50
            Case 2
                chart.ChartAreas(0).AxisY.Maximum = 370
                chart.ChartAreas(0).AxisY.Minimum = 140
                chart.ChartAreas(0).AxisY.Interval = 23
            Case 3
                chart.ChartAreas(0).AxisY.Maximum = 100
                chart.ChartAreas(0).AxisY.Minimum = 0
                chart.ChartAreas(0).AxisY.Interval = 10
        End Select

        ' Binding comes after the series members are set, so the points are read from data2's
        ' Prueba labels and Decimal columns.
        chart.DataBind()

        chart.ChartAreas(0).AxisX.Interval = 1
        chart.ChartAreas(0).AxisX.IntervalAutoMode = _
            DataVisualization.Charting.IntervalAutoMode.FixedCount
    End Sub
    '' <summary>
    '' Encripta una cadena de caracteres mediante el algoritmo TripleDES
    '' </summary>
    '' <param name="buffer">Texto que se va a encriptar</param>
    '' <returns>Cadena binaria encriptada</returns>
    Public Shared Function Encriptar(ByVal buffer As Byte()) As Byte()

        ' Encriptar and Desencriptar must build identical key and IV bytes; the IV is 8 ASCII
        ' bytes, matching the TripleDES block size.
        Dim _IV As Byte() = ASCIIEncoding.ASCII.GetBytes("talnevio")
        Dim _key As Byte() = Convert.FromBase64String("REPLACEWITHYOURKEYREPLACEWITHKEY")
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider

        des.Key = _key
        des.IV = _IV

        ' With the provider's default PKCS7 padding, the output grows to the next multiple of 8:
        ' 10 input bytes give 16 output bytes, and 16 give 24.
        Return des.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length)
    End Function

    '' <summary>
    '' Desencripta una cadena de caracteres binarios mediante el algoritmo TripleDES
    '' </summary>
    '' <param name="buffer">Cadena de caracteres encriptada</param>
    '' <returns>Texto desencriptado</returns>
    Public Shared Function Desencriptar(ByVal buffer As Byte()) As String

        Dim _IV As Byte() = ASCIIEncoding.ASCII.GetBytes("talnevio")
        Dim _key As Byte() = Convert.FromBase64String("REPLACEWITHYOURKEYREPLACEWITHKEY")
        Dim des As New Security.Cryptography.TripleDESCryptoServiceProvider

        des.Key = _key
        des.IV = _IV
        Try
            ' Decoded as UTF-8 to mirror crearCert, which encodes the text as UTF-8 before
            ' encrypting.
            Return Text.UTF8Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Catch ex As Exception
            ' Any decryption or decoding exception is turned into the literal string Error instead
            ' of propagating.
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Reverses crearCert; only decryption errors are caught, so a missing or unreadable file still
    ''' throws here.
    ''' </summary>
    Public Shared Function leerCert(ruta As String) As String
        Return Desencriptar(File.ReadAllBytes(ruta))
    End Function

    Public Shared Sub crearCert(ruta As String, serie As String)
        File.WriteAllBytes(ruta, Encriptar(Text.UTF8Encoding.UTF8.GetBytes(serie)))
    End Sub

    Public Shared Sub encriptarRTF(ruta As String)
        ' The extension after the last dot is replaced, so c:\docs\a.rtf becomes c:\docs\a.000; a
        ' path with no dot makes Substring throw.
        File.WriteAllBytes(ruta.Substring(0, ruta.LastIndexOf("."c)) + ".000", Encriptar(File.ReadAllBytes(ruta)))
    End Sub

    ''' <summary>
    ''' Swaps a grid's rows and columns: each grid row becomes a Decimal column named by its cell 3,
    ''' each grid column from index 4 becomes a table row labelled by its header, and one
    ''' RangeColumn series is bound per grid row.
    ''' </summary>
    Public Shared Function cargaChartESH2Comparativo(datos As DataGridView, ByRef chart As _
        DataVisualization.Charting.Chart, nombre As String, Optional nombre2 As String = "") As DataTable

        Dim dataTable As New DataTable
        dataTable.Columns.Add(nombre, GetType(String))


        For Each dataRow As DataGridViewRow In datos.Rows
            dataTable.Columns.Add(dataRow.Cells(3).Value, GetType(Decimal))
        Next


        ' For a grid with 7 columns, columns 4, 5 and 6 become table rows 0, 1 and 2.
        For z As Integer = 4 To datos.ColumnCount - 1
            dataTable.Rows.Add()
            dataTable(z - 4)(0) = datos.Columns(z).HeaderText
        Next
        Dim r As Integer = 1
        ' r is both the 1-based grid row and the table column it fills, since column 0 holds the
        ' labels.
        For Each dataRow As DataGridViewRow In datos.Rows

            Dim o As Integer = 1
            For o = 4 To (datos.ColumnCount - 1)
                dataTable(o - 4)(r) = datos.Rows(r - 1).Cells(o).Value
            Next
            r = r + 1

        Next
        chart.Titles.Clear()
        chart.Titles.Add("Análisis Comparativo por " + nombre)
        chart.Titles(0).Font = New System.Drawing.Font("Cambria", 14, System.Drawing.FontStyle.Bold)

        chart.DataSource = dataTable

        chart.Series.Clear()
        For j As Integer = 1 To datos.Rows.Count

            chart.Series.Add(dataTable.Columns(j).ColumnName)

            chart.Series(j - 1).XValueMember = dataTable.Columns(0).ColumnName
            chart.Series(j - 1).YValueMembers = dataTable.Columns(j).ColumnName
            chart.Series(j - 1).ChartType = DataVisualization.Charting.SeriesChartType.RangeColumn
            chart.Series(j - 1).LegendText = dataTable.Columns(j).ColumnName

        Next

        chart.ChartAreas(0).Area3DStyle.Enable3D = False
        chart.ChartAreas(0).AxisX.Interval = 1
        chart.ChartAreas(0).AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount

        ' When nombre is nivel, the Y axis title comes from nombre2 instead.
        If nombre = "nivel" Then
            chart.ChartAreas(0).AxisY.Title = nombre2
        Else
            chart.ChartAreas(0).AxisY.Title = nombre
        End If

        ' Assigning to the function name sets the return value, so DataBind still runs before the
        ' method returns.
        cargaChartESH2Comparativo = dataTable
        chart.DataBind()
    End Function

    ''' <summary>
    ''' Returns True as soon as any cell outside column 0 in any table equals 1; the GoTo leaves all
    ''' three loops at once, and CInt throws on DBNull or non-numeric cells.
    ''' </summary>
    Public Shared Function tienePonderadas(matriz() As DataTable) As Boolean
        Dim result As Boolean = False
        For i As Integer = 0 To matriz.Length - 1
            For f As Integer = 0 To matriz(i).Rows.Count - 1

                For c As Integer = 1 To matriz(i).Columns.Count - 1
                    If CInt(matriz(i)(f)(c)) = 1 Then
                        result = True
                        GoTo regreso
                    End If
                Next
            Next
        Next
regreso:
        Return result
    End Function
End Class
