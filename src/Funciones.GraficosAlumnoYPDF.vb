' Turns grid data into chart tables and column charts, and merges a folder of PDF files into one
' document. cargaChartESH2 counts, for each row of one grid, how many rows of a second grid fall
' in each of four levels. cargaChartAlum charts percentages for selected rows of a single grid,
' using porcentajeFila for each value. Both reset the titles, series and axes of the passed chart
' and bind it to a new DataTable. mergePDF feeds each file to agregaPDF, which copies its pages
' onto the shared open Document and writer, and the input files are removed only after a merge
' with no reported error.
Imports MySql.Data.MySqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports System.IO
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Partial Public Class Funciones
  ''' <summary>
  ''' Builds one row per row of datos and one count column per level name, so niv1 to niv4 must be
  ''' distinct because DataTable rejects duplicate column names. For "PSU" or "PTU" the table is
  ''' returned with columns but no rows, and the chart is left unchanged.
  ''' </summary>
  Public Shared Function cargaChartESH2(tipo As String, datos As DataGridView, datos2 As DataGridView, ByRef chart As DataVisualization.Charting.Chart, niv1 As String, niv2 As String, niv3 As String, niv4 As String, nivs As Integer) As DataTable
    Dim alumeshs As New DataTable
    alumeshs.Columns.Add("ESH", GetType(String))
    alumeshs.Columns.Add(niv1, GetType(Integer))
    alumeshs.Columns.Add(niv2, GetType(Integer))
    alumeshs.Columns.Add(niv3, GetType(Integer))
    alumeshs.Columns.Add(niv4, GetType(Integer))
    If tipo <> "PSU" And tipo <> "PTU" Then
      For Each fila As DataGridViewRow In datos.Rows
        alumeshs.Rows.Add(fila.Cells(1).Value.ToString, 0, 0, 0, 0)
      Next

      ' Each datos2 row is one respondent, and the level for the datos row at index ecol sits in
      ' column 5*(ecol+1), so rows 0, 1 and 2 read columns 5, 10 and 15. A value that matches none
      ' of the four names is not counted.
      For Each fila As DataGridViewRow In datos2.Rows
        For ecol As Integer = 0 To datos.Rows.Count - 1
          Select Case fila.Cells(5 * (ecol + 1)).Value.ToString

            Case niv1
              alumeshs(ecol)(1) = CInt(alumeshs(ecol)(1)) + 1
            Case niv2
              alumeshs(ecol)(2) = CInt(alumeshs(ecol)(2)) + 1
            Case niv3
              alumeshs(ecol)(3) = CInt(alumeshs(ecol)(3)) + 1
            Case niv4
              alumeshs(ecol)(4) = CInt(alumeshs(ecol)(4)) + 1
          End Select
        Next
      Next

      chart.Titles.Clear()
      ' For "TP" the title depends on the header of column 1 of datos; for other types the title
      ' is built from that header directly.
      If tipo = "TP" Then
        If datos.Columns(1).HeaderText = "Eje" Or datos.Columns(1).HeaderText = "Objetivo Aprendizaje" Then
          chart.Titles.Add("Distribución de Niveles de Logro por Objetivos de Aprendizaje")
        ElseIf datos.Columns(1).HeaderText = "Habilidad" Or datos.Columns(1).HeaderText = "Aprendizajes Esperados" Then
          chart.Titles.Add("Distribución de Niveles de Logro por Aprendizajes Esperados")
        ElseIf datos.Columns(1).HeaderText = "Objetivos de Aprendizaje" Or datos.Columns(1).HeaderText = "Criterios de Evaluación" Then
          chart.Titles.Add("Distribución de Niveles de Logro por Criterios de Evaluación")
        End If
      Else
        chart.Titles.Add("Distribución de Niveles de Logro por " & datos.Columns(1).HeaderText)
      End If

      chart.Titles(0).Font = New System.Drawing.Font("Cambria", 14, FontStyle.Bold)
      chart.DataSource = alumeshs
      chart.Series.Clear()

      ' Only the first nivs level columns become series, so nivs must be between 0 and 4. Each
      ' series draws one column per datos row, labelled from the ESH column.
      For i = 1 To nivs
        chart.Series.Add(alumeshs.Columns(i).ColumnName)
        chart.Series(i - 1).XValueMember = alumeshs.Columns(0).ColumnName
        chart.Series(i - 1).YValueMembers = alumeshs.Columns(i).ColumnName
        chart.Series(i - 1).ChartType = DataVisualization.Charting.SeriesChartType.RangeColumn
        chart.Series(i - 1).LegendText = alumeshs.Columns(i).ColumnName
      Next

      chart.ChartAreas(0).Area3DStyle.Enable3D = False
      ' An interval of 1 forces a label on every category.
      chart.ChartAreas(0).AxisX.Interval = 1
      chart.ChartAreas(0).AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount
      chart.ChartAreas(0).AxisY.Title = "N° de alumnos"
      chart.DataBind()
    End If
    Return alumeshs
  End Function

  ''' <summary>
  ''' Collects one percentage for each selected row of datos, using row colors and labels as section
  ''' markers, and charts the values as a single series on a 0 to 100 axis.
  ''' </summary>
  Public Shared Sub cargaChartAlum(datos As DataGridView, ByRef chart As DataVisualization.Charting.Chart, tipo As String)
    Dim porcsal As New DataTable
    porcsal.Columns.Add(tipo, GetType(String))
    porcsal.Columns.Add("Rendimiento (%)", GetType(Decimal))
    Dim bol1 As Boolean = False
    Dim bolhp As Integer = 0

    ' Once a row labelled "Habilidades" or "Aprendizajes Esperados" is seen, bolhp stays 1 for the
    ' rest of the loop, which splits the grid into a part before that row and a part from that row
    ' onward.
    For Each fila As DataGridViewRow In datos.Rows
      If fila.Cells(1).Value.ToString = "Habilidades" Or fila.Cells(1).Value.ToString = "Aprendizajes Esperados" Then
        bolhp = 1
      End If
      ' "Areas" and "Indicadores" take the white rows of the first part, skipping row 0. "OAH" and
      ' "Criterios de Evaluación" take the white rows of the second part, including the marker row
      ' itself if it is white.
      If tipo = "Areas" Or tipo = "Indicadores" Then
        If bolhp > 0 Then
        ElseIf fila.DefaultCellStyle.BackColor = Color.White AndAlso fila.Index > 0 Then
          porcsal.Rows.Add()
          porcsal(porcsal.Rows.Count - 1)(0) = fila.Cells(1).Value
          porcsal(porcsal.Rows.Count - 1)(1) = porcentajeFila(fila)
        End If

      ElseIf tipo = "OAH" Or tipo = "Criterios de Evaluación" Then
        If bolhp > 0 Then
          If fila.DefaultCellStyle.BackColor = Color.White AndAlso fila.Index > 0 Then
            porcsal.Rows.Add()
            porcsal(porcsal.Rows.Count - 1)(0) = fila.Cells(1).Value
            porcsal(porcsal.Rows.Count - 1)(1) = porcentajeFila(fila)
          End If
        Else
        End If
      Else
        ' For any other tipo, a gray row opens a section. bol1 is true only inside the section
        ' whose label equals tipo, and the light gray rows of that section are charted.
        If fila.DefaultCellStyle.BackColor = Color.Gray Then
          If fila.Cells(1).Value.ToString = tipo Then
            bol1 = True
          Else
            bol1 = False
          End If
        End If
        If bol1 Then
          If fila.DefaultCellStyle.BackColor = Color.LightGray Then
            porcsal.Rows.Add()
            porcsal(porcsal.Rows.Count - 1)(0) = fila.Cells(1).Value
            porcsal(porcsal.Rows.Count - 1)(1) = porcentajeFila(fila)
          End If
        End If
      End If
    Next

    chart.Titles.Clear()
    chart.Titles.Add("Detalle por " & tipo)
    chart.Titles(0).Font = New System.Drawing.Font("Cambria", 14, FontStyle.Bold)
    chart.DataSource = porcsal
    chart.Series.Clear()

    ' porcsal has two columns, so this loop adds one series.
    For i = 1 To porcsal.Columns.Count - 1
      chart.Series.Add(porcsal.Columns(i).ColumnName)
      chart.Series(i - 1).XValueMember = tipo
      chart.Series(i - 1).YValueMembers = porcsal.Columns(i).ColumnName
      chart.Series(i - 1).ChartType = DataVisualization.Charting.SeriesChartType.RangeColumn
      chart.Series(i - 1).LegendText = porcsal.Columns(i).ColumnName
    Next

    chart.ChartAreas(0).Area3DStyle.Enable3D = False
    chart.ChartAreas(0).AxisX.Interval = 1
    chart.ChartAreas(0).AxisX.IntervalAutoMode = DataVisualization.Charting.IntervalAutoMode.FixedCount
    chart.ChartAreas(0).AxisY.Minimum = 0
    chart.ChartAreas(0).AxisY.Maximum = 100
    chart.ChartAreas(0).AxisY.Interval = 10
    chart.DataBind()
  End Sub

  ''' <summary>
  ''' Returns the share of cell 2 in the sum of cells 2 to 5, as a percent with one decimal. For
  ''' example, 1,2,0,0 gives 100*1/3 = 33.33, which rounds to 33.3. A zero total returns 0 instead
  ''' of dividing by zero.
  ''' </summary>
  Private Shared Function porcentajeFila(fila As DataGridViewRow) As Decimal
    Dim total As Integer = CInt(fila.Cells(2).Value) + CInt(fila.Cells(3).Value) + CInt(fila.Cells(4).Value) + CInt(fila.Cells(5).Value)
    If total = 0 Then Return 0
    Return Decimal.Round(100 * CDec(CInt(fila.Cells(2).Value) / total), 1, MidpointRounding.AwayFromZero)
  End Function

  ''' <summary>
  ''' Merges every file directly inside ruta, in sorted name order, into destino and then deletes
  ''' the inputs. An existing destino is removed first, and if that removal fails nothing is merged.
  ''' </summary>
  Public Shared Sub mergePDF(ruta As String, destino As String)
    Dim fFile As New DirectoryInfo(ruta)
    Dim vFile() As FileInfo
    Dim sPath As String() = Nothing

    Dim bolerr As Boolean = False


    If File.Exists(destino) Then
      Try
        File.Delete(destino)
      Catch ex As Exception
        MsgBox("El archivo ya existe: " & destino & " y no pudo ser eliminado.", MsgBoxStyle.Critical, "Error")
        bolerr = True
      End Try
    End If

    sPath = Directory.GetFiles(ruta)

    ' With an empty folder nothing is written, although an old destino has already been deleted.
    If sPath.Length > 0 And bolerr = False Then
      Dim oPdfDoc As New Document
      Dim fsDestino As New FileStream(destino, FileMode.Create)
      Dim oPdfWriter As PdfWriter = PdfWriter.GetInstance(oPdfDoc, fsDestino)

      oPdfDoc.Open()
      ' Sorting fixes the page order by file name, since GetFiles gives no guaranteed order.
      Array.Sort(sPath)

      For Each sInFilePath As String In sPath
        ' A failing input is reported and skipped. The merge goes on, but bolerr keeps the inputs
        ' from being deleted.
        Try
          agregaPDF(sInFilePath, oPdfDoc, oPdfWriter)
        Catch ex As Exception
          MsgBox(sInFilePath & vbTab & ex.Message, MsgBoxStyle.Critical, "Error")
          bolerr = True
        End Try

      Next

      ' The document is closed before the writer. If closing fails, the partial output is closed
      ' and removed.
      Try
        oPdfDoc.Close()
        oPdfWriter.Close()
      Catch ex As Exception
        MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        bolerr = True
        Try
          fsDestino.Close()
          File.Delete(destino)
        Catch ex2 As Exception
        End Try
      End Try

      ' The listed files are deleted here only if no error was reported while appending or
      ' closing.
      If bolerr = False Then
      For Each sFilePath As String In sPath
        Try
          File.Delete(sFilePath)
        Catch ex As Exception
          MsgBox(sFilePath & " no pudo ser eliminado, " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
      Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Appends every page of one PDF to the open document, keeping each page's displayed size and
  ''' orientation.
  ''' </summary>
  Public Shared Sub agregaPDF(sInFilePath As String, ByRef oPdfDoc As Document, ByRef oPdfWriter As PdfWriter)
    'Funcion que agrega los archivos PDF, en el documento que se ira generando.
    Dim oPdfContByte As PdfContentByte = oPdfWriter.DirectContent
    Dim oPdfReader As PdfReader = New PdfReader(sInFilePath)
    Dim iNumOfPages As Integer = oPdfReader.NumberOfPages
    Dim iPageNum As Integer = 0

    While (iPageNum < iNumOfPages)
      iPageNum = iPageNum + 1
      ' SetPageSize applies to the next page, so it must come before NewPage.
      oPdfDoc.SetPageSize(oPdfReader.GetPageSizeWithRotation(iPageNum))
      oPdfDoc.NewPage()
      Dim oImportedPage As PdfImportedPage = oPdfWriter.GetImportedPage(oPdfReader, iPageNum)
      Dim iPageRotation As Integer = oPdfReader.GetPageRotation(iPageNum)

      ' For 90 or 270 degrees, the matrix (0,-1,1,0) turns the content a quarter turn, and the
      ' offset of the rotated height moves it back onto the page. Other rotations, including 0 and
      ' 180, are placed unchanged.
      If iPageRotation = 90 Or iPageRotation = 270 Then
        oPdfContByte.AddTemplate(oImportedPage, 0, -1.0F, 1.0F, 0, 0, oPdfReader.GetPageSizeWithRotation(iPageNum).Height)
      Else
        oPdfContByte.AddTemplate(oImportedPage, 1.0F, 0, 0, 1.0F, 0, 0)
      End If
    End While
    ' FreeReader writes what the writer still holds from this reader before the reader is closed.
    oPdfWriter.FreeReader(oPdfReader)
    oPdfReader.Close()
  End Sub

End Class
