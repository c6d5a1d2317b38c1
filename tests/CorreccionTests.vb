''' <summary>
''' Drives the correction path on fresh databases. Preparar creates a four-question Curr test and
''' its two students. Corregir scores one answer string through addCorr with the per-tag keys, and
''' each test then reads the result tables directly. updateCorr, updateejesubhab, updateCorrAlcalde,
''' updateDetalle and deleteCorrecciones act on rows that an earlier Corregir wrote, so within a
''' test that order matters. Messages the code would show are collected by Dialogos.Cerrar: an empty
''' list means a silent run, and a DialogResult can be supplied to answer a question.
''' </summary>
Public Class CorreccionTests

    ''' <summary>
    ''' A Curr test made by addPruebas: questions 1-3 closed (1: a; 2: b, c half; 3: d), question 4
    ''' open (PMax 2), all tagged OAE/indicator/skill 1, and two students with a course.
    ''' </summary>
    Public Shared Function Preparar(base As String, ByRef pr As Estructuras.Prueba) As String
        Dim rutacn = BaseDatos.Nueva(base)
        ' Seeds one grade, subject, course, two students (ids 1 and 2, both in course 1) and one
        ' item in each tag table. Every tag used below therefore has id 1.
        BaseDatos.Ejecutar(rutacn, "INSERT INTO Grados(Nombre) VALUES ('1A'); INSERT INTO Asignaturas(Nombre) VALUES ('Lenguaje');" &
            "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (1, 1); INSERT INTO Cursos(Nombre, IdGrado) VALUES ('1A', 1);" &
            "INSERT INTO Alumnos(Rut, Nombre) VALUES ('111111111', 'Ana'), ('222222222', 'Beto'); INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 1, 1), (2, 1, 1);" &
            "INSERT INTO OAE(Nombre) VALUES ('OA1'); INSERT INTO IndicadoresEvaluacion(Nombre) VALUES ('I1'); INSERT INTO Habilidades(Nombre) VALUES ('H1');" &
            "INSERT INTO OAH(Nombre) VALUES ('OAH1'); INSERT INTO IndicadorOAH(Nombre) VALUES ('IO1')")
        ' One row per question and one column per option. Row 2 gives b the value 2 and c the
        ' value 1, the full and half answers of question 2.
        Dim pauta As New DataTable
        For Each l In {"A", "B", "C", "D", "E"}
            pauta.Columns.Add(l, GetType(Integer))
        Next
        pauta.Rows.Add(1, 0, 0, 0, 0)
        pauta.Rows.Add(0, 2, 1, 0, 0)
        pauta.Rows.Add(0, 0, 0, 1, 0)
        pauta.Rows.Add(1, 0, 0, 0, 0)
        Dim unidades As New DataTable
        unidades.Columns.Add("Unidad")
        ' Question 4 is the open one, with maximum 2. The returned id goes into the Prueba so
        ' later calls reach the stored test.
        Dim id = ConexionDB.addPruebas(False, 5, "Curr", rutacn, "Prueba i8", 1, 1, Today, 3, {4}, {New Byte() {7, 8}}, {2}, {0.5D}, 1, 1D, 60, 100, 0, {pauta}, 2024, False, unidades)
        pr = New Estructuras.Prueba().nueva("Prueba i8", CInt(id), 1, "Curr", 1, 1, 60, 100, 1, 0, 2024, False, 3, prega:=1)
        Return rutacn
    End Function

    ''' <summary>Runs addCorr the way the correction form does, with OAE, indicator and skill 1.</summary>
    Public Shared Function Corregir(rutacn As String, pr As Estructuras.Prueba, rut As String, resp As String, fecha As Date, Optional respuesta As DialogResult = DialogResult.OK) As List(Of String)
        Dim uno As New DataTable
        uno.Columns.Add("Id", GetType(Integer))
        uno.Rows.Add(1)
        ' The full key is loaded once. Each tag key is loaded for tag id 1 of OAE, indicator or
        ' skill, and Funciones.Correctas turns each key into the form addCorr takes.
        Dim pauta = pr.loadPauta(rutacn)
        ' A 3 by 1 grid of DataTable arrays: the first index is the tag kind (0 OAE, 1 indicator,
        ' 2 skill), the second the only tag.
        Dim cors(2, 0)() As DataTable
        cors(0, 0) = Funciones.Correctas(pr.loadPauta(rutacn, 1, "OAE"))
        cors(1, 0) = Funciones.Correctas(pr.loadPauta(rutacn, 1, "Indicador"))
        cors(2, 0) = Funciones.Correctas(pr.loadPauta(rutacn, 1, "Habilidad"))
        ' Whatever addCorr shows is returned. respuesta answers any question it asks, which is how
        ' the duplicate check is steered.
        Return Dialogos.Cerrar(Sub() ConexionDB.addCorr(rutacn, rut, 1, resp, pr, Funciones.Correctas(pauta), pauta, 4D, 5.5D, fecha, New DataTable, cors, uno, uno, uno), respuesta)
    End Function

    <Fact>
    Public Sub AddCorrGuardaResultadoDetalleYNivel()
        Dim pr As Estructuras.Prueba
        Dim rutacn = Preparar("t_i8_addcorr", pr)
        ' A stored open-question score of 1.5 for student 1 on question 4, which shows up below as
        ' PAb.
        BaseDatos.Ejecutar(rutacn, "INSERT INTO CorrAbtasCurr(IdAlumno, IdPrueba, Pregunta, Puntaje) VALUES (1, " & pr.Id & ", 4, 1.5)")
        Assert.Empty(Corregir(rutacn, pr, "111111111", "acdx", #3/10/2024#))
        Dim r = BaseDatos.Tabla(rutacn, "SELECT B, M, O, PPon, PCer, PAb, Nota FROM ResultadosCurr")
        ' 4.5 = 2 + 1 + 1.5, the sum of PCer, PPon and PAb: a and d fully right, c giving half of
        ' question 2's 2 points, and the stored open score.
        Assert.Equal({4.5D, 1.5D, 0D, 1D, 2D, 1.5D}, r.Rows(0).ItemArray.Take(6).Select(Function(v) CDec(v)))
        ' 4.5 of 6 points is 75 %. The grades asserted in these tests fit a 1-7 scale with 4.0 at
        ' 60 %: 4 + 3 × (75 − 60) / 40 = 5.125, shown as 5.1.
        Assert.Equal(5.1, CDbl(r(0)("Nota")), 2)
        Dim d = BaseDatos.Tabla(rutacn, "SELECT Tipo, B, T FROM DetalleAlumnoCurr ORDER BY Tipo")
        ' One detail row per tag kind. Every question carries tag 1 of each kind, so each row
        ' repeats the totals 4.5 of 6.
        Assert.Equal({"1 4.50 6.00", "2 4.50 6.00", "3 4.50 6.00"}, d.AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))
        Assert.Equal("2 5.10", String.Join(" ", BaseDatos.Tabla(rutacn, "SELECT Niv, Prom FROM NivelAlumno WHERE IdAlumno = 1").Rows(0).ItemArray))

        ' A second correction asks first: No keeps the stored one, Yes replaces it.
        Dim vistos = Corregir(rutacn, pr, "111111111", "bbdo", #3/15/2024#, DialogResult.No)
        ' The question shows the stored Rut 111111111 written as 11111111-1.
        Assert.StartsWith("Duplicado: El alumno Ana, Rut 11111111-1 ya cuenta con una corrección", vistos.Single())
        Assert.Equal(4.5D, CDec(BaseDatos.Valor(rutacn, "SELECT B FROM ResultadosCurr")))
        ' Answering Yes leaves exactly one message, and the stored result becomes the one for
        ' bbdo.
        Assert.Single(Corregir(rutacn, pr, "111111111", "bbdo", #3/15/2024#, DialogResult.Yes))
        Assert.Equal("3.00 1.00 1.00", String.Join(" ", BaseDatos.Tabla(rutacn, "SELECT B, M, O FROM ResultadosCurr").Rows(0).ItemArray))
        ' All three detail rows are rewritten with the new total rather than added beside the old
        ' ones.
        Assert.Equal(3L, CLng(BaseDatos.Valor(rutacn, "SELECT COUNT(*) FROM DetalleAlumnoCurr WHERE B = 3")))
    End Sub

    <Fact>
    Public Sub UpdateCorrRecalculaTrasCambiarLaPauta()
        Dim pr As Estructuras.Prueba
        Dim rutacn = Preparar("t_i8_updcorr", pr)
        BaseDatos.Ejecutar(rutacn, "INSERT INTO CorrAbtasCurr(IdAlumno, IdPrueba, Pregunta, Puntaje) VALUES (1, " & pr.Id & ", 4, 1.5)")
        Corregir(rutacn, pr, "111111111", "acdx", #3/10/2024#)
        Corregir(rutacn, pr, "222222222", "bbmo", #3/10/2024#)
        ' Question 1 now takes b instead of a.
        BaseDatos.Ejecutar(rutacn, "UPDATE RespuestasCurr SET A = 0, B = 1 WHERE Pregunta = 1")
        ' Both stored answer strings are rescored against the changed key. Student 1 loses
        ' question 1 (4.5 − 1 = 3.5, 58.3 %, grade 1 + 3 × 58.3 / 60 ≈ 3.9). Student 2 gains it (1
        ' + 2 = 3, 50 %, grade 3.5).
        Assert.Empty(Dialogos.Cerrar(Sub() pr.updateCorr(rutacn, 4D, 5.5D)))
        Assert.Equal({"1 3.50 2.50 3.9", "2 3.00 1.00 3.5"}, BaseDatos.Tabla(rutacn, "SELECT IdAlumno, B, M, Nota FROM ResultadosCurr ORDER BY IdAlumno").AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))
        ' The levels follow the new grades: both drop to 1.
        Assert.Equal({"1 1 3.90", "2 1 3.50"}, BaseDatos.Tabla(rutacn, "SELECT IdAlumno, Niv, Prom FROM NivelAlumno ORDER BY IdAlumno").AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))

        ' The detail rows follow too, rebuilt for the whole test.
        Dim pauta = pr.loadPauta(rutacn)
        ' The same pauta is passed twice. The rebuilt rows carry the new totals 3.5 and 3.0.
        Assert.Empty(Dialogos.Cerrar(Sub() pr.updateejesubhab(rutacn, pr.Id, pauta, pauta)))
        Assert.Equal({"1 1 3.50", "1 2 3.50", "1 3 3.50", "2 1 3.00", "2 2 3.00", "2 3 3.00"}, BaseDatos.Tabla(rutacn, "SELECT IdAlumno, Tipo, B FROM DetalleAlumnoCurr ORDER BY IdAlumno, Tipo").AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))

        ' The Alcalde route re-scores the copy IDP against a key loaded elsewhere.
        BaseDatos.Ejecutar(rutacn, "UPDATE RespuestasCurr SET A = 1, B = 0 WHERE Pregunta = 1")
        pr.Conexion = rutacn
        Assert.Empty(Dialogos.Cerrar(Sub() pr.updateCorrAlcalde(rutacn, 4D, 5.5D, pr.Id, pr.loadPauta(rutacn))))
        ' With a restored as the answer to question 1, student 1 regains the 4.5 of the first
        ' correction.
        Assert.Equal(4.5D, CDec(BaseDatos.Valor(rutacn, "SELECT B FROM ResultadosCurr WHERE IdAlumno = 1")))
    End Sub

    <Fact>
    Public Sub UpdateDetalleReconstruyeSoloSuParYEnLaBaseLocal()
        Dim pr As Estructuras.Prueba
        Dim rutacn = Preparar("t_i8_detalle", pr)
        ' Answer o leaves question 4 unscored, and no open score is stored here. So a, d and half
        ' of question 2 make every detail total 3.
        Corregir(rutacn, pr, "111111111", "acdo", #3/10/2024#)
        ' The key and the open questions are read from the institutional copy.
        pr.Conexion = Preparar("t_i8_detalle_inst", Nothing)
        ' The second database comes from the same Preparar, so it holds the same key and question
        ' layout that updateDetalle reads from it.
        pr.IDInstitucional = pr.Id
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.updateDetalle(rutacn, pr.Id, "Curr", 3, pr)))
        ' Skills (3) and OAH (4) are rebuilt; the OAE (1) and indicator (2) rows addCorr wrote stay.
        Assert.Equal({"1 3.00", "2 3.00", "3 3.00", "4 3.00"}, BaseDatos.Tabla(rutacn, "SELECT Tipo, B FROM DetalleAlumnoCurr ORDER BY Tipo").AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))
        ' The institutional copy only supplies data; no detail row is written to it.
        Assert.Equal(0L, CLng(BaseDatos.Valor(pr.Conexion, "SELECT COUNT(*) FROM DetalleAlumnoCurr")))
        ' A table suffix that is not a plain name is refused before anything is deleted.
        Assert.Equal({"Error: El tipo de prueba no es válido."}, Dialogos.Cerrar(Sub() ConexionDB.updateDetalle(rutacn, pr.Id, "Curr;", 1, pr)))
        ' The refused call left all four rows in place.
        Assert.Equal(4L, CLng(BaseDatos.Valor(rutacn, "SELECT COUNT(*) FROM DetalleAlumnoCurr")))
    End Sub

    <Fact>
    Public Sub DeleteCorreccionesBorraSoloLosAlumnosSeleccionados()
        Dim pr As Estructuras.Prueba
        Dim rutacn = Preparar("t_i8_borrar", pr)
        Corregir(rutacn, pr, "111111111", "acdo", #3/10/2024#)
        Corregir(rutacn, pr, "222222222", "bbmo", #3/10/2024#)
        Dim tablas = {"ResultadosCurr", "DetalleAlumnoCurr", "ComentariosCurr", "CorrAbtasCurr", "HojasAbtasCurr", "AlumnoPruebaOnline"}
        ' Both students get a row in each listed table, so each table can be checked for keeping
        ' only student 2.
        BaseDatos.Ejecutar(rutacn, String.Format("INSERT INTO ComentariosCurr(IdPrueba, IdAlumno) VALUES ({0}, 1), ({0}, 2); INSERT INTO CorrAbtasCurr(IdAlumno, IdPrueba, Pregunta) VALUES (1, {0}, 4), (2, {0}, 4);" &
            "INSERT INTO HojasAbtasCurr(IdAlumno, IdPrueba) VALUES (1, {0}), (2, {0}); INSERT INTO PruebaOnline(IdPrueba, TipoPrueba) VALUES ({0}, 'Curr'); INSERT INTO AlumnoPruebaOnline VALUES (1, 1), (1, 2)", pr.Id))
        Dim data = BaseDatos.Tabla(rutacn, "SELECT IdAlumno FROM ResultadosCurr")
        ' Full-row selection and no new-row placeholder make SelectedRows exactly the rows chosen.
        ' ClearSelection drops any default selection before row 0 (student 1) is picked.
        Dim grilla As New DataGridView With {.SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AllowUserToAddRows = False}
        grilla.Columns.Add("IdAlumno", "IdAlumno")
        grilla.Rows.Add("1")
        grilla.Rows.Add("2")
        grilla.ClearSelection()
        grilla.Rows(0).Selected = True
        Assert.Empty(Dialogos.Cerrar(Sub() pr.deleteCorrecciones(rutacn, grilla.SelectedRows, data)))
        For Each t In tablas
            Assert.Equal(t & " 2", t & " " & String.Join(",", BaseDatos.Tabla(rutacn, "SELECT DISTINCT IdAlumno FROM " & t).AsEnumerable.Select(Function(f) f(0))))
        Next
        ' The in-memory table passed as data also loses the deleted student's row.
        Assert.Equal(2L, CLng(data.Rows.Cast(Of DataRow).Single()("IdAlumno")))
    End Sub

    <Fact>
    Public Sub DetalleRespDaElResultadoDeCadaPregunta()
        Dim pr As Estructuras.Prueba
        Dim rutacn = Preparar("t_i8_detresp", pr)
        ' Flattens every table detalleResp returns into one line per question: number, mark,
        ' verdict, then the full and partial right options (X for the open question).
        Dim filas = Function(r As String) pr.detalleResp(rutacn, r, 1).SelectMany(Function(t) t.AsEnumerable).Select(Function(f) String.Join(" ", f.ItemArray))
        Assert.Equal({"1 a Buena a -", "2 c P. Buena b c", "3 m Mal marcada d -", "4 x Abierta X X"}, filas("acmx"))
        ' A question with no right option is annulled, whatever was marked.
        BaseDatos.Ejecutar(rutacn, "UPDATE RespuestasCurr SET D = 0 WHERE Pregunta = 3")
        ' With no option set, question 3 shows Anulada and x even though d was marked. A
        ' three-letter answer string yields three rows.
        Assert.Equal({"1 b Mala a -", "2 o Omitida b c", "3 d Anulada x -"}, filas("bod"))
        Assert.Equal(2, pr.detalleResp(rutacn, "bod", 1)(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub AddCorrEscribeLasColumnasDeCadaTipo()
        Dim rutacn = BaseDatos.Nueva("t_i8_tipos")
        BaseDatos.Ejecutar(rutacn, "INSERT INTO Alumnos(Rut, Nombre) VALUES ('111111111', 'Ana')")
        ' Two closed questions, with a right on 1 and b right on 2. The answer ao gets 1 right and
        ' omits 2.
        Dim pauta As New DataTable
        For Each c In {"Pregunta", "A", "B", "C", "D", "E"}
            pauta.Columns.Add(c, GetType(Integer))
        Next
        pauta.Rows.Add(1, 1, 0, 0, 0, 0)
        pauta.Rows.Add(2, 0, 1, 0, 0, 0)
        ' PSU conversion: raw 0 is 150 (percentile 1), raw 2 is 850 (percentile 99).
        Dim conv As New DataTable
        For Each c In {"PC", "PS", "P"}
            conv.Columns.Add(c, GetType(Integer))
        Next
        conv.Rows.Add(0, 150, 1)
        conv.Rows.Add(2, 850, 99)
        Dim vacia As New DataTable
        Dim cors(2, 0)() As DataTable
        ' The same test id 1 is scored as each type in turn. Each type writes to its own
        ' Resultados table, so the three runs do not overwrite each other.
        For Each tipo In {"Base", "SIMCE", "PSU"}
            Dim pr = New Estructuras.Prueba().nueva("P", 1, 1, tipo, 1, 1, 60, 100, 1, 0, 2024, False, 2)
            Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.addCorr(rutacn, "111111111", 1, "ao", pr, Funciones.Correctas({pauta}), {pauta}, 4D, 5.5D, #3/10/2024#, conv, cors, vacia, vacia, vacia)))
        Next
        Assert.Equal("ao", BaseDatos.Valor(rutacn, "SELECT Respuesta FROM ResultadosBase"))
        ' SIMCE keeps 149 + 2.15 x 50 % in P; PSU keeps raw 1 and its interpolated score and percentile.
        Assert.Equal("1.00 1.00 3.5 256", String.Join(" ", BaseDatos.Tabla(rutacn, "SELECT B, O, Nota, P FROM ResultadosSIMCE").Rows(0).ItemArray))
        ' Raw 1 lies halfway between the conversion rows for 0 and 2: PS = 150 + (850 − 150) / 2 =
        ' 500 and P = 1 + (99 − 1) / 2 = 50.
        Assert.Equal("1.00 3.5 1 500 50", String.Join(" ", BaseDatos.Tabla(rutacn, "SELECT B, Nota, PC, PS, P FROM ResultadosPSU").Rows(0).ItemArray))
    End Sub
End Class
