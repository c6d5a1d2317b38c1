Imports System.IO
Imports ClosedXML.Excel

''' <summary>CargaBase's Excel imports: each test writes the workbook it imports and reads back rows and notes.</summary>
Public Class CargaBaseTests

    ''' <summary>A workbook in the temp folder with one sheet per entry: name, then rows of cells.</summary>
    Private Shared Function Libro(archivo As String, ParamArray hojas() As Object) As String
        Dim ruta = Path.Combine(Path.GetTempPath(), "t_i14_" & archivo & ".xlsx")
        Using wb As New XLWorkbook()
            For h = 0 To hojas.Length - 1 Step 2
                Dim ws = wb.Worksheets.Add(CStr(hojas(h)))
                Dim filas = CType(hojas(h + 1), Object()())
                For r = 0 To filas.Length - 1
                    For c = 0 To filas(r).Length - 1
                        If filas(r)(c) IsNot Nothing Then ws.Cell(r + 1, c + 1).Value = filas(r)(c)
                    Next
                Next
            Next
            wb.SaveAs(ruta)
        End Using
        Return ruta
    End Function

    ''' <summary>The rows of a sheet under its header, as texts ("" for empty cells).</summary>
    Private Shared Function Hoja(ruta As String, nombre As String) As List(Of String())
        Using wb As New XLWorkbook(ruta)
            Dim ws = wb.Worksheet(nombre)
            Dim n = ws.LastColumnUsed().ColumnNumber()
            Return ws.RowsUsed().Skip(1).Select(Function(r) Enumerable.Range(1, n).Select(Function(c) r.Cell(c).GetString()).ToArray()).ToList()
        End Using
    End Function

    <Fact>
    Public Sub ImportarCursosAgregaYAnotaErroresYAdvertencias()
        Dim cn = BaseDatos.Nueva("t_i14_cursos")
        BaseDatos.Ejecutar(cn, "INSERT INTO Cursos(Nombre,IdGrado) VALUES ('1A',1)")
        Dim ruta = Libro("cursos", "Cursos", New Object()() {
            New Object() {"Curso", "Grado", "Id Grado"},
            New Object() {"2B", "Segundo", 2},
            New Object() {"1A", "Primero", 1},
            New Object() {Nothing, "Tercero", 3}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarCursos(cn, ruta, New ProgressBar))
        Assert.Equal({": Cursos ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 2" & vbLf & "Otros Problemas: 0"}, vistos)
        Assert.Equal(2L, BaseDatos.Valor(cn, "SELECT IdGrado FROM Cursos WHERE Nombre='2B'"))
        Assert.Equal({"1A", "Primero", "1", "Curso ya ingresado"}, Hoja(ruta, "Advertencias").Single())
        Assert.Equal({"", "Tercero", "3", "Curso en blanco"}, Hoja(ruta, "Errores").Single())
    End Sub
End Class
