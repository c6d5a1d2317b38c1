Imports System.IO
Imports ClosedXML.Excel

Public Class EncuestasTests
    ''' <summary>
    ''' Two answer dates. Responses are grouped by them, and the filtered queries and the filtered
    ''' export select the later one.
    ''' </summary>
    Private Shared ReadOnly D1 As New Date(2024, 3, 1)
    Private Shared ReadOnly D2 As New Date(2024, 4, 2)

    ''' <summary>Two answer types (3 and 5 options), two topics and survey 1: questions 1-2 on topic 1, 3-5 on topic 2.</summary>
    Private Shared Function Preparar(nombre As String, Optional pdf As Byte() = Nothing) As String
        Dim rutacn = BaseDatos.Nueva(nombre)
        ' Option texts fill ten slots, with blanks for unused ones, and the last argument is the
        ' option count. The tenth slot reads back as column J.
        ConexionDB2.addTipo(rutacn, "Frecuencia", {"Nunca", "A veces", "Siempre", "", "", "", "", "", "", ""}, 3)
        ConexionDB2.addTipo(rutacn, "Acuerdo", {"Muy en desacuerdo", "En desacuerdo", "Neutral", "De acuerdo", "Muy de acuerdo", "", "", "", "", "X"}, 5)
        ' Columns hold the topic id, answer type id, question count and statement. addEncuesta
        ' numbers questions in row order, so the counts 2 and 3 add up to the 5 it is given.
        Dim tipos As New DataTable
        For Each c In {"Tema", "Tipo", "Preguntas", "Nombre"}
            tipos.Columns.Add(c)
        Next
        tipos.Rows.Add(ConexionDB.CrearTemaEncuestaBase(rutacn, "Convivencia", 1), 1, 2, "Convivencia escolar")
        tipos.Rows.Add(ConexionDB.CrearTemaEncuestaBase(rutacn, "Estudio", 2), 2, 3, "Hábitos de estudio")
        ' When PDF bytes are given, they are stored in Encuestas.PDF.
        ConexionDB.addEncuesta(rutacn, "Clima", 2, 5, D1, tipos, 1, pdf)
        Return rutacn
    End Function

    ''' <summary>
    ''' Has the same name and counts as the survey Preparar creates, and the instance methods below
    ''' read that survey through it.
    ''' </summary>
    Private Shared ReadOnly Enc As New Estructuras.Encuesta("Clima", 1, 2, 5)

    ''' <summary>
    ''' Returns one column as strings in row order, so whole columns can be compared to arrays.
    ''' </summary>
    Private Shared Function Col(dt As DataTable, c As String) As String()
        Return dt.AsEnumerable().Select(Function(r) r(c).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub DefinirEncuestaConTemasYBase()
        Dim rutacn = Preparar("t_i12_definir", {1, 2, 3})
        Assert.Equal("Estudio", ConexionDB.nombre_tema(2, rutacn))
        Dim dist = BaseDatos.Tabla(rutacn, "SELECT Pregunta, Tema, IdTipo FROM DistribucionEncuesta WHERE IdEncuesta = 1 ORDER BY Pregunta")
        Assert.Equal({"1", "1", "2", "2", "2"}, Col(dist, "Tema"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Col(dist, "Pregunta"))
        Assert.Equal(New Byte() {1, 2, 3}, BaseDatos.Valor(rutacn, "SELECT PDF FROM Encuestas"))
        Assert.Equal({"Convivencia escolar", "Hábitos de estudio"}, Col(BaseDatos.Tabla(rutacn, "SELECT Enunciado FROM TemasEncPers ORDER BY Tema"), "Enunciado"))
        ' Returns one row per topic and answer type, named "topic: type", with the first and last
        ' question numbers in Min and Max.
        Dim gt = ConexionDB.grupo_tema(1, rutacn)
        Assert.Equal({"Convivencia: Frecuencia", "Estudio: Acuerdo"}, Col(gt, "Nombre"))
        Assert.Equal({"1", "3"}, Col(gt, "Min"))
        Assert.Equal({"2", "5"}, Col(gt, "Max"))
        Assert.Equal({"NO"}, Col(ConexionDB.loadEncuestas(rutacn), "Personalizada"))
        ' The survey is not personalised until CrearEncuestaBase runs. After that,
        ' VERIFEncuestaBase is true and loadEncuestas reports SI.
        Assert.False(ConexionDB.VERIFEncuestaBase(rutacn, 1))
        Assert.True(ConexionDB.CrearEncuestaBase(rutacn))
        Assert.True(ConexionDB.VERIFEncuestaBase(rutacn, 1))
        Assert.Equal({"SI"}, Col(ConexionDB.loadEncuestas(rutacn), "Personalizada"))
        ' RelTest links 7 to test type 1, which GetIdTipoTest resolves and GetNombreTest names.
        BaseDatos.Ejecutar(rutacn, "INSERT INTO TipoTest(Nombre) VALUES ('Socioemocional'); INSERT INTO RelTest VALUES (7, 1);")
        Assert.Equal(1, ConexionDB.GetIdTipoTest(rutacn, 7))
        Assert.Equal("Socioemocional", ConexionDB.GetNombreTest(rutacn, 1))
        ' A topic with questions of two types gives one row per type.
        BaseDatos.Ejecutar(rutacn, "UPDATE DistribucionEncuesta SET IdTipo = 1 WHERE IdEncuesta = 1 AND Pregunta = 5")
        ' OrderBy fixes the order, since the order in which grupo_tema returns rows is not what is
        ' tested.
        Assert.Equal({"Convivencia: Frecuencia|1|2", "Estudio: Acuerdo|3|4", "Estudio: Frecuencia|5|5"},
                     ConexionDB.grupo_tema(1, rutacn).AsEnumerable().Select(Function(f) $"{f(0)}|{f(1)}|{f(2)}").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ErroresSeAvisanSinEscribir()
        Dim rutacn = Preparar("t_i12_errores")
        ' A null name and an empty topics table give one error box and no new survey, leaving only
        ' the one from Preparar.
        Dim vistos = Dialogos.Cerrar(Sub() ConexionDB.addEncuesta(rutacn, Nothing, 1, 1, D1, New DataTable, 0, Nothing))
        Assert.StartsWith("Error: Se produjo un error al crear la encuesta.", Assert.Single(vistos))
        Assert.Equal(1L, CLng(BaseDatos.Valor(rutacn, "SELECT COUNT(*) FROM Encuestas")))
        Dim n As Integer = -1, tema As String = Nothing
        ' An unknown type and an unknown topic each raise one message and return 0 and an empty
        ' string.
        Assert.Single(Dialogos.Cerrar(Sub() n = ConexionDB.GetCantidadOpcionesEncuesta(rutacn, "99")))
        Assert.Single(Dialogos.Cerrar(Sub() tema = ConexionDB.nombre_tema(99, rutacn)))
        Assert.Equal((0, ""), (n, tema))
    End Sub

    <Fact>
    Public Sub TiposDeRespuestaYBancoDePreguntas()
        Dim rutacn = Preparar("t_i12_tipos")
        ' Creates a third answer type with two options.
        ConexionDB.addTipo(rutacn, "SiNo", "Sí", "No", "", "", "", 2)
        ' The trailing 3 selects the third type. Its name and third option change, while Opciones
        ' stays at 2, the count it was created with.
        ConexionDB.updateTipo(rutacn, "Si o no", "Sí", "No", "No sé", "", "", 3)
        ' The trailing 1 selects Frecuencia, whose tenth slot becomes Otra.
        ConexionDB2.updateTipo(rutacn, "Frecuencia", {"Nunca", "A veces", "Siempre", "", "", "", "", "", "", "Otra"}, 1)
        Dim t = ConexionDB.loadTipoResp(rutacn)
        ' Types come back sorted by name.
        Assert.Equal({"Acuerdo", "Frecuencia", "Si o no"}, Col(t, "Nombre"))
        Assert.Equal({"5", "3", "2"}, Col(t, "Opciones"))
        Assert.Equal({"X", "Otra", ""}, Col(t, "J"))
        Assert.Equal("No sé", t(2)("C"))
        ' Returns only the types this survey uses, not the new third one.
        Assert.Equal({"Acuerdo", "Frecuencia"}, Col(Enc.getTipos(rutacn), "Nombre").OrderBy(Function(n) n).ToArray())
        Assert.Equal(8, ConexionDB.getTipos(rutacn, 1).Columns.Count)
        ' One option count per question, in question order: 3 for each topic 1 question and 5 for
        ' each topic 2 question.
        Assert.Equal({"3", "3", "5", "5", "5"}, Col(Enc.loadOpciones(rutacn), "Opciones"))
        ' The two fixed options come first, followed by the type's ten slots, for twelve entries
        ' in all.
        Assert.Equal({"No Sabe/No Responde", "Nula", "Nunca", "A veces", "Siempre", "", "", "", "", "", "", "Otra"}, ConexionDB.GetOpcionesEncuesta(rutacn, "1"))
        ' a type that is not there gives only the two fixed options
        Assert.Equal({"No Sabe/No Responde", "Nula", "", "", "", "", "", "", "", "", "", ""}, ConexionDB.GetOpcionesEncuesta(rutacn, "99"))
        Assert.Equal(5, ConexionDB.GetCantidadOpcionesEncuesta(rutacn, "2"))
        ' The first question in the bank gets id 1, and CargartemasEncuesta then files it under
        ' topic 2.
        Dim idp = ConexionDB.CargarPregEncuesta(rutacn, "¿Te sientes seguro?")
        Assert.Equal(1, idp)
        Assert.True(ConexionDB.CargartemasEncuesta(rutacn, idp, 2))
        Assert.Equal(2L, CLng(BaseDatos.Valor(rutacn, "SELECT IdTema FROM PreguntaEnTema WHERE IdPregunta = 1")))
        Assert.Equal("Acuerdo", ConexionDB.CargarTipoResp(rutacn, 2))
        ' 3 is the option count Frecuencia was created with.
        Assert.Equal(3, ConexionDB.CargarOpciones(rutacn, 1))
        Dim o = ConexionDB.CargarOpcionesTIPO(rutacn, 2)
        ' Column E holds the fifth option text.
        Assert.Equal("Muy de acuerdo", o(0)("E"))
        Assert.Equal(5, CInt(o(0)("Opciones")))
    End Sub

    <Fact>
    Public Sub EncuestaPersonalizadaDesdeGrilla()
        Dim rutacn = Preparar("t_i12_pers")
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False}
        dgv.Columns.Add("N", "N")
        dgv.Columns.Add("Texto", "Texto")
        ' A row with T in the first column starts a topic, and its text is the topic statement.
        ' Every other row is a question.
        For Each fila In {({"T", "Convivir"}), ({"1", "¿Q1?"}), ({"2", "¿Q2?"}), ({"T", "Estudiar"}), ({"3", "¿Q3?"})}
            dgv.Rows.Add(fila)
        Next
        ' False with 0 creates a survey; the later call with True and 1 rewrites survey 1.
        ConexionDB2.guardarDatosEncuesta(rutacn, "Clima escolar", "2024", "Liceo 1", dgv, False, 0)
        Dim data = Enc.getData(rutacn)
        Assert.Equal("Liceo 1", data(0)(0)("Institucion"))
        Assert.Equal({"¿Q1?", "¿Q2?", "¿Q3?"}, Col(data(1), "Enunciado"))
        ' The DataGridView indexer takes the column first and the row second. This line edits the
        ' second question, and the next one renames the second topic.
        dgv(1, 2).Value = "¿Q2 nueva?"
        dgv(1, 3).Value = "Estudio"
        ConexionDB2.guardarDatosEncuesta(rutacn, "Clima", "2025", "Liceo 1", dgv, True, 1)
        Dim asig As New DataTable, nombre As String = "", temas As Integer
        Dim tb = {New TextBox, New TextBox, New TextBox}
        ' Fills asig, nombre and temas through ByRef parameters, and fills the three text boxes.
        ' The returned array holds the questions first and the topic statements second.
        Dim r = ConexionDB2.cargaEncuestaPersonalizada(rutacn, 1, asig, nombre, temas, tb(0), tb(1), tb(2))
        Assert.Equal({"Clima", "2025", "Liceo 1"}, tb.Select(Function(x) x.Text))
        Assert.Equal(("Clima", 2), (nombre, temas))
        Assert.Equal({"2", "3"}, Col(asig, "Preguntas"))
        Assert.Equal({"¿Q1?", "¿Q2 nueva?", "¿Q3?"}, Col(r(0), "Enunciado"))
        Assert.Equal({"Convivir", "Estudio"}, Col(r(1), "Enunciado"))
    End Sub

    <Fact>
    Public Sub RespuestasPorGrupoYFecha()
        Dim rutacn = Preparar("t_i12_resp")
        ' Each response holds one letter per question. ConexionDB2.addResp and ConexionDB.addResp
        ' write to the same responses, which gives four in total.
        ConexionDB2.addResp(rutacn, "abcab", Enc, D1, 41)
        ConexionDB2.addResp(rutacn, "bbcaa", Enc, D1, 42)
        ConexionDB2.addResp(rutacn, "ccbab", Enc, D2, 41)
        ConexionDB.addResp(rutacn, "aaaaa", Enc, D2, 42)
        Assert.Equal(4, Enc.getEncuestados(rutacn).Rows.Count)
        Assert.Equal(2, Enc.getConsultas(rutacn).Rows.Count)
        Assert.Equal({D1, D2}, Enc.getFechas(rutacn).AsEnumerable().Select(Function(r) CDate(r("Fecha"))))
        Assert.Equal({"3", "3", "5", "5", "5"}, Col(Enc.getDistribucion(rutacn), "Opciones"))
        Assert.Equal(4, Enc.getRespuestas(rutacn).Rows.Count)
        ' The group argument goes into the query as text. It can be a bare value or a quoted list,
        ' and an empty string matches nothing.
        Assert.Equal({"abcab", "ccbab"}, Col(Enc.getRespuestas(rutacn, "41"), "Respuesta"))
        Assert.Equal(4, Enc.getRespuestas(rutacn, "'41','42'").Rows.Count)
        Assert.Empty(Enc.getRespuestas(rutacn, "").Rows)
        ' The extra select and where fragments are added to the query as given.
        Assert.Equal({"42", "42"}, Col(Enc.getRespuestasTabla(rutacn, ", R.Grupo", "AND R.Grupo = 42"), "Grupo"))
        Assert.Equal({"41", "42"}, Col(Enc.GetGrupos(rutacn), "Grupo"))
        Dim temas = Enc.getTemas(rutacn)
        Assert.Equal({"Convivencia escolar", "Hábitos de estudio"}, Col(temas, "Nombre"))
        Assert.Equal({"2", "3"}, Col(temas, "Cantidad"))
        ' Ordered by group first, then by date within each group.
        Assert.Equal({"abcab", "ccbab", "bbcaa", "aaaaa"}, Col(Enc.getRespuestasMasGrupo(rutacn), "Respuesta"))
        Assert.Equal({"aaaaa"}, Col(Enc.getRespuestasMasGrupoFiltro(rutacn, "42", D2), "Respuesta"))
        ' Returns only responses at the later date that belong to one of the listed groups.
        Assert.Equal({"ccbab", "aaaaa"}, Col(Enc.getRespuestasMasGrupoFiltro(rutacn, "41,42", D2), "Respuesta"))
    End Sub

    <Fact>
    Public Sub ExportaRespuestasAExcel()
        Dim rutacn = Preparar("t_i12_excel")
        ConexionDB2.addResp(rutacn, "abcab", Enc, D1, 41)
        ' One letter short, so the last answer cell of this row is blank in the sheet.
        ConexionDB2.addResp(rutacn, "bbca", Enc, D2, 42)
        Dim todo = Path.Combine(Path.GetTempPath(), "t_i12_todo.xlsx"), filtro = Path.Combine(Path.GetTempPath(), "t_i12_filtro.xlsx")
        ' Old files are deleted first so the workbooks read back were written by this run.
        File.Delete(todo)
        File.Delete(filtro)
        ' Then Process.Start(file) fails under Mono 6.8 ("Access denied": no xdg-open fallback), after the save.
        Assert.Equal({"Seleccione el destino...: " & todo, "Finalizado: Datos exportados exitosamente."},
                     Dialogos.Cerrar(Sub() Funciones.ReporteGeneralEncuestaExcel(rutacn, Nothing, Enc), ruta:=todo).Take(2))
        ' Index 0 is the save dialog's entry and index 1 is the success box.
        Assert.Equal("Finalizado: Datos exportados exitosamente.",
                     Dialogos.Cerrar(Sub() Funciones.ReporteGeneralEncuestaFiltroExcel(rutacn, Nothing, Enc, "42", D2), ruta:=filtro)(1))
        Using wb As New XLWorkbook(todo), wf As New XLWorkbook(filtro)
            Dim h = wb.Worksheet("Matriz de Respuestas"), hf = wf.Worksheet("Matriz de Respuestas")
            ' Row 2 heads each topic-and-type group at its first question column. Questions start
            ' at column 4, so question 3 sits in column 6.
            Assert.Equal("Convivencia: Frecuencia", h.Cell(2, 4).GetString())
            Assert.Equal("Estudio: Acuerdo", h.Cell(2, 6).GetString())
            ' Row 3 carries the question numbers; column 8 holds question 5.
            Assert.Equal(5, h.Cell(3, 8).GetValue(Of Integer))
            ' Each response row holds a running number, its date, its group, then one answer per
            ' column.
            Assert.Equal({"1", D1.ToString(), "41", "a", "b", "c", "a", "b"}, Enumerable.Range(1, 8).Select(Function(c) h.Cell(4, c).GetString()))
            Assert.Equal({"42", "b", "b", "c", "a", ""}, Enumerable.Range(3, 6).Select(Function(c) h.Cell(5, c).GetString()))
            Assert.Equal({"1", D2.ToString(), "42", "b"}, Enumerable.Range(1, 4).Select(Function(c) hf.Cell(4, c).GetString()))
            ' The filtered sheet holds only the later group 42 response, so row 5 stays empty.
            Assert.True(hf.Cell(5, 1).IsEmpty())
        End Using
    End Sub
End Class
