Imports System.IO
Imports ClosedXML.Excel

Public Class ExportacionesTests
    Private Const Titulo As String = "Seleccione el destino...: "

    Private Shared Function Destino(nombre As String) As String
        Dim ruta = Path.Combine(Path.GetTempPath(), nombre)
        File.Delete(ruta)
        Return ruta
    End Function

    Private Shared Function Alumnos() As DataTable
        Dim t As New DataTable
        For Each c In {"Rut", "Nombre", "Curso", "Respuesta"}
            t.Columns.Add(c)
        Next
        t.Rows.Add("111111111", "Ana", "1A", "aBo")
        t.Rows.Add("222222222", "Beto", "1A", "xd")
        Return t
    End Function

    ' Each export ends with Process.Start(file), which fails under Mono 6.8 ("Access denied") after the save.
    <Fact>
    Public Sub ReporteGeneralExcelEscribePuntajesYMatrizDeRespuestas()
        Dim pr As Estructuras.Prueba
        Dim rutacn = CorreccionTests.Preparar("t_i11_export", pr)
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False}
        For Each c In {"Nombre", "Forma", "Respuesta", "Rut", "Curso1"}
            dgv.Columns.Add(c, c)
        Next
        dgv.Rows.Add("Ana", 1, "acdo", "111111111", "1A")
        dgv.Rows.Add("Beto", 1, "bbx", "222222222", "1A")
        Dim ruta = Destino("t_i11_general.xlsx")
        Dim vistos = Dialogos.Cerrar(Sub() Funciones.ReporteGeneralExcel(rutacn, dgv, pr), ruta:=ruta)
        Assert.Equal({Titulo & ruta, "Finalizado: Datos exportados exitosamente."}, vistos.Take(2))
        Using wb As New XLWorkbook(ruta)
            Assert.Equal({"Puntajes", "Matriz de Respuestas"}, wb.Worksheets.Take(2).Select(Function(h) h.Name))
            Dim p = wb.Worksheet("Puntajes"), m = wb.Worksheet("Matriz de Respuestas")
            Assert.Equal({"Rut", "Nombre", "Forma", "Curso", "1", "2", "3", "4"}, Enumerable.Range(1, 8).Select(Function(c) p.Cell(2, c).GetString()))
            Assert.Equal(XLAlignmentHorizontalValues.Center, p.Cell(2, 8).Style.Alignment.Horizontal)
            Assert.Equal({"111111111", "Ana", "1", "1A", "1", "1", "1", "0"}, Enumerable.Range(1, 8).Select(Function(c) p.Cell(3, c).GetString()))
            Assert.Equal({"0", "2", "0"}, Enumerable.Range(5, 3).Select(Function(c) p.Cell(4, c).GetString()))
            Assert.Equal({"b", "b", "x"}, Enumerable.Range(5, 3).Select(Function(c) m.Cell(4, c).GetString()))
        End Using
    End Sub

    <Fact>
    Public Sub ReporteBasicoEnExcelYEnTextoDeAnchoFijo()
        Dim pr As New Estructuras.Prueba With {.pregc = 3}
        Dim xlsx = Destino("t_i11_basico.xlsx"), txt = Destino("t_i11_basico.txt")
        Assert.Equal("Finalizado: Datos exportados exitosamente.", Dialogos.Cerrar(Sub() Funciones.ReporteGeneralExcelBasico("", Alumnos(), pr), ruta:=xlsx)(1))
        Using wb As New XLWorkbook(xlsx)
            Dim m = wb.Worksheet("Matriz de Respuestas")
            Assert.Equal({"Rut", "Nombre", "Curso", "1", "2", "3"}, Enumerable.Range(1, 6).Select(Function(c) m.Cell(2, c).GetString()))
            Assert.Equal({"111111111", "Ana", "1A", "a", "B", "o"}, Enumerable.Range(1, 6).Select(Function(c) m.Cell(3, c).GetString()))
        End Using

        Assert.Equal({Titulo & txt, "Finalizado: Datos exportados exitosamente."}, Dialogos.Cerrar(Sub() Funciones.ReporteGeneralTXTBasico("", Alumnos(), pr), ruta:=txt).Take(2))
        Dim lineas = File.ReadAllLines(txt)
        Assert.Equal("111111111".PadRight(21) & vbTab & "Ana".PadRight(40) & vbTab & Space(11) & vbTab & "1" & vbTab & "2" & vbTab & "0", lineas(0))
        Assert.EndsWith(Space(11) & vbTab & "0" & vbTab & "4", lineas(1))
    End Sub
End Class
