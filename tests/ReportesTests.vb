''' <summary>
''' Reports I: results per test, course and school comparisons, achievement by axis and skill, the
''' student's result sheet. One school database (t_i9_reportes): Matemática of 4° básico (IdRel 5),
''' courses 4A (Ana level 1, Beto level 2) and 4B (Carla), Curr test 1 (key a b c d; Ana abcd, Beto
''' abaa, Carla a---), Curr test 2 a manager test (Institucional -1) with open question 5 worth 2,
''' SIMCE test 1 of ensayo 1. The manager reports read client 1 (TalnevioDB8, made fresh) and
''' repGenESHInitAlcalde reads lectorop_db42 (made fresh).
''' </summary>
Public Class ReportesTests
    ''' <summary>
    ''' Built once, when the class is first used. Ruta is the connection text that every fact passes
    ''' to ConexionDB and Prueba calls.
    ''' </summary>
    Private Shared ReadOnly Ruta As String = Preparar()
    ''' <summary>
    ''' Connection to the client database, which the manager fact creates fresh and fills before
    ''' use.
    ''' </summary>
    Private Const Cliente1 As String = "Server=127.0.0.1;Database=TalnevioDB8;Uid=admin;Pwd=admin;"
    ''' <summary>
    ''' Connection to the database that the cross-database fact creates fresh and fills before
    ''' calling repGenESHInitAlcalde.
    ''' </summary>
    Private Const Lectorop As String = "Server=127.0.0.1;Database=lectorop_db42;Uid=admin;Pwd=admin;"

    Private Shared Function Preparar() As String
        Dim r = BaseDatos.Nueva("t_i9_reportes")
        ' RelAsigGrad ties relation 5 to subject 2, and RelAlumCur's last column gives Ana and
        ' Carla level 1 and Beto level 2. In test 1, questions 1 and 2 belong to axis 2, skill
        ' Resolver and OAE Sumar, while questions 3 and 4 belong to axis 3, skill Modelar and OAE
        ' Medir. Only question 1 carries indicator 2, and only questions 1 and 2 carry OAH 2.
        BaseDatos.Ejecutar(r, "REPLACE INTO Asignaturas (IdAsignatura, Nombre) VALUES (2, 'Matemática');
            INSERT INTO RelAsigGrad VALUES (5, 2, 4);
            INSERT INTO Cursos (IdCurso, Nombre, IdGrado) VALUES (1, '4A', 4), (2, '4B', 4);
            INSERT INTO Alumnos (IdAlumno, Rut, Nombre) VALUES (1, '111111111', 'Ana'), (2, '222222222', 'Beto'), (3, '333333333', 'Carla');
            INSERT INTO RelAlumCur VALUES (1, 1, 5, 1), (2, 1, 5, 2), (3, 2, 5, 1);
            INSERT INTO Ejes (IdEje, Nombre) VALUES (2, 'Números'), (3, 'Geometría');
            INSERT INTO EjesEnRel VALUES (2, 5), (3, 5);
            INSERT INTO Areas (IdArea, Nombre) VALUES (2, 'Cálculo'), (3, 'Figuras');
            INSERT INTO RelEjesAreas VALUES (2, 2), (3, 3);
            INSERT INTO Habilidades (IdHabilidad, Nombre) VALUES (2, 'Resolver'), (3, 'Modelar');
            INSERT INTO HabsEnRel VALUES (2, 5), (3, 5);
            INSERT INTO OAH (IdOAH, Nombre) VALUES (2, 'Argumentar');
            INSERT INTO RelHabsOAH VALUES (2, 2);
            INSERT INTO OAE (IdOAE, Nombre) VALUES (2, 'Sumar'), (3, 'Medir');
            INSERT INTO RelEjesOAE (IdEje, IdOAE) VALUES (2, 2), (3, 3);
            INSERT INTO IndicadoresEvaluacion (IdIndicador, Nombre) VALUES (2, 'Suma dos cifras');
            INSERT INTO PruebasCurr (IdPrueba, Nombre, IdRel, Fecha, PregC, NotaMin, P4, P7, Institucional) VALUES
              (1, 'Prueba 1', 5, '2024-05-02', 4, 1, 60, 100, 0), (2, 'Prueba red', 5, '2024-06-03', 4, 1, 60, 100, -1);
            INSERT INTO RespuestasCurr (IdPrueba, Forma, Pregunta, A, B, C, D, E) VALUES (1, 1, 1, 1, 0, 0, 0, 0), (1, 1, 2, 0, 1, 0, 0, 0),
              (1, 1, 3, 0, 0, 1, 0, 0), (1, 1, 4, 0, 0, 0, 1, 0), (2, 1, 1, 1, 0, 0, 0, 0), (2, 1, 2, 0, 1, 0, 0, 0),
              (2, 1, 3, 0, 0, 1, 0, 0), (2, 1, 4, 0, 0, 0, 1, 0), (2, 1, 5, 1, 0, 0, 0, 0);
            INSERT INTO EjesHabsCurr (IdPrueba, Pregunta, IdEje, IdArea, IdHabilidad, IdOAH, IdOAE, IdIndicador) VALUES
              (1, 1, 2, 2, 2, 2, 2, 2), (1, 2, 2, 2, 2, 2, 2, 1), (1, 3, 3, 3, 3, 1, 3, 1), (1, 4, 3, 3, 3, 1, 3, 1),
              (2, 1, 2, 2, 2, 2, 2, 2), (2, 2, 2, 2, 2, 2, 2, 1), (2, 3, 3, 3, 3, 1, 3, 1), (2, 4, 3, 3, 3, 1, 3, 1), (2, 5, 2, 2, 2, 1, 2, 1);
            INSERT INTO PregAbtasCurr (IdPrueba, Pregunta, PMax) VALUES (2, 5, 2);
            INSERT INTO ResultadosCurr (IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES
              (1, 1, 1, 'abcd', 4, 0, 0, 7, '2024-05-02'), (1, 2, 1, 'abaa', 2, 2, 0, 3.5, '2024-05-02'),
              (1, 3, 1, 'a---', 1, 0, 3, 2, '2024-05-02'), (2, 1, 1, 'abcd', 4, 0, 0, 7, '2024-06-03');
            INSERT INTO ResultadosBase VALUES (1, 1, 'abcd', '2024-05-02');
            INSERT INTO EnsayosSIMCE (IdEnsayo, Nombre, C1, C2) VALUES (1, 'Ensayo 4°', 250, 300);
            INSERT INTO DistEnsayosSIMCE VALUES (1, 5);
            INSERT INTO PruebasSIMCE (IdPrueba, Nombre, IdEnsayo, Fecha, Institucional) VALUES (1, 'Simce 1', 1, '2024-07-01', 0);
            INSERT INTO ResultadosSIMCE (IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, P, Fecha) VALUES
              (1, 1, 1, 'abcd', 4, 0, 0, 7, 364, '2024-07-01'), (1, 2, 1, 'abaa', 2, 2, 0, 3.5, 256, '2024-07-01');
            INSERT INTO ResultadosTP (IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES (1, 3, 1, 'ab', 2, 0, 0, 6.5, '2024-07-01');
            INSERT INTO EjesUniversitario (IdEjes, Nombre, IdRel) VALUES (2, 'Álgebra U', 5);
            INSERT INTO AreasUniversitario (IdArea, Nombre, IdEjes) VALUES (2, 'Matrices', 2);
            INSERT INTO RespuestasUniversitario (IdPrueba, Forma, Pregunta, A) VALUES (1, 1, 1, 1);
            INSERT INTO EjesHabsUniversitario (IdPrueba, Pregunta, IdEje, IdArea) VALUES (1, 1, 2, 2);")
        Return r
    End Function

    ''' <summary>
    ''' Builds a Prueba for a Curr test of relation 5 with one form. prega defaults to 0; the
    ''' manager fact passes 1 for test 2, the test with an open question.
    ''' </summary>
    Private Shared Function Curr(id As Integer, Optional prega As Integer = 0) As Estructuras.Prueba
        Return New Estructuras.Prueba With {.Tipo = "Curr", .Id = id, .Asig = 5, .Formas = 1, .notamin = 1, .p4 = 60, .p7 = 100, .prega = prega}
    End Function

    ''' <summary>The per-student table of the achievement report: Nombre, five columns per item, extra, IdAlumno last.</summary>
    Private Shared Function Alumnos(items As Integer, Optional extra As String() = Nothing) As DataTable
        ' Nombre sits at index 0 and columns c1 to c(5 × items) at 1 to 5 × items, followed by
        ' IdAlumno and then any extra columns. With 2 items, IdAlumno is at index 11; with 6 items
        ' it is at 31, leaving 29 as the last c column.
        Dim t As New DataTable
        t.Columns.Add("Nombre")
        For i = 1 To 5 * items
            t.Columns.Add("c" & i)
        Next
        t.Columns.Add("IdAlumno")
        For Each c In If(extra, {})
            t.Columns.Add(c)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Values of one column, given by index or name, in row order.
    ''' </summary>
    Private Shared Function Col(t As DataTable, c As Object) As Object()
        Return t.AsEnumerable().Select(Function(r) r(c)).ToArray()
    End Function

    ''' <summary>
    ''' Formats the named cells of row i as numbers with at most two decimals, joined by bars. Each
    ''' of those cells must convert to Double.
    ''' </summary>
    Private Shared Function Fila(t As DataTable, i As Integer, ParamArray c As String()) As String
        Return String.Join("|", c.Select(Function(x) CDbl(t(i)(x)).ToString("0.##")))
    End Function

    ''' <summary>
    ''' Text of one column, given by index or name, in row order.
    ''' </summary>
    Private Shared Function Textos(t As DataTable, c As Object) As String()
        Return t.AsEnumerable().Select(Function(r) r(c).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub ResultadosDeUnaPruebaPorAlumno()
        Dim p = Curr(1)
        Dim t As DataTable = Nothing, simce As DataTable = Nothing, base As DataTable = Nothing, alc As DataTable = Nothing
        Dim res As DataTable = Nothing, niv As DataTable = Nothing, tp As DataTable = Nothing
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         res = ConexionDB.loadRes(Ruta, p)
                                         simce = ConexionDB.loadResAlcalde(Ruta, "SIMCE", 1)
                                         tp = ConexionDB.loadResAlcalde(Ruta, "TP", 1)
                                         t = p.getResultados(Ruta)
                                         niv = p.getResultados(Ruta, 1)
                                         base = New Estructuras.Prueba With {.Tipo = "Base", .Id = 1}.getResultadosBasico(Ruta)
                                         alc = p.getResultadosAlcalde(Ruta, "1", 7, 0, "Colegio")
                                     End Sub))
        Assert.Equal({"Ana", "Beto", "Carla"}, Textos(res, 0))
        Assert.Equal({7.0, 3.5, 2.0}, Col(res, 1).Select(Function(v) CDbl(v)))
        ' Only Ana and Beto have SIMCE results, 364 and 256.
        Assert.Equal({364, 256}, Col(simce, 1).Select(Function(v) CInt(v)))
        ' a TP test gives its grades
        Assert.Equal({6.5}, Col(tp, 1).Select(Function(v) CDbl(v)))
        Assert.Equal({"abcd", "abaa", "a---"}, Textos(t, "Respuesta"))
        ' Writing the Integer 4 and reading back 4D shows that the Puntaje column is typed
        ' Decimal.
        t(0)("Puntaje") = 4
        Assert.Equal(4D, t(0)("Puntaje"))
        ' Levels come from RelAlumCur's last column: Ana 1, Beto 2, Carla 1.
        Assert.Equal({1L, 2L, 1L}, Col(niv, "Nivel").Select(Function(v) CLng(v)))
        ' The Base row gives name, answers, course and the Rut as stored.
        Assert.Equal({"Ana", "abcd", "4A", "111111111"}, base.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        ' The Rut comes back with a hyphen before its last digit. Curso1 joins the given school
        ' name and the course with an arrow, and cliente echoes the "7" passed in.
        Assert.Equal({"11111111-1", "Colegio->4A", "7"}, {alc(0)("Rut").ToString(), alc(0)("Curso1").ToString(), alc(0)("cliente").ToString()})
    End Sub

    <Fact>
    Public Sub CursosQueRindieronYCorregidos()
        Dim p = Curr(1)
        Dim cursos, corr, niveles, todos, todosIV, alc, rinden, corregidos, prs, prs2, prsAlc, grado As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         cursos = p.loadCursos(Ruta)
                                         corr = p.loadCursosCorr(Ruta)
                                         ' Each suffix is appended to the course name for one
                                         ' level. Ana and Beto split 4A into N1 and N2, and Carla
                                         ' puts 4B in N1.
                                         niveles = p.loadCursosCorr(Ruta, " N1", " N2", " N3")
                                         todos = ConexionDB.loadCursosTodosLosQueTiene(Ruta, 5, "Curr", False, False)
                                         ' With the default flags instead of False, False, the
                                         ' same call returns no rows.
                                         todosIV = ConexionDB.loadCursosTodosLosQueTiene(Ruta, 5, "Curr")
                                         alc = p.loadCursosCorrAlcalde("7", Ruta, 1)
                                         rinden = ConexionDB.loadCursosRindenPrueba(Ruta, "Curr", 1)
                                         ' Each row is id, course name and the client 7 passed in.
                                         ' The rows are sorted before comparison, so their order
                                         ' is not checked.
                                         corregidos = ConexionDB.LoadCursosCorregidos(Ruta, 4, 5, "Curr", 7)
                                         prs = ConexionDB.LoadPruebasCorregidos(Ruta, 4, 5, "Curr")
                                         prs2 = ConexionDB.LoadPruebasCorregidos2(Ruta, 4, 5, "Curr")
                                         prsAlc = ConexionDB.LoadPruebasCorregidosAlcalde(Ruta, 4, 5, "Curr")
                                         grado = ConexionDB.datagrado(Ruta, 1)
                                     End Sub))
        Assert.Equal({"4A", "4B"}, Textos(cursos, "Curso"))
        Assert.Equal({"4A", "4B"}, Textos(corr, "Curso"))
        Assert.Equal({"4A N1", "4A N2", "4B N1"}, Textos(niveles, "Curso"))
        Assert.Equal({"4A", "4B"}, Textos(todos, "Curso"))
        Assert.Empty(todosIV.Rows)
        Assert.Equal({"4A|7", "4B|7"}, alc.AsEnumerable().Select(Function(r) r("Curso").ToString() & "|" & r("cliente").ToString()))
        Assert.Equal({"4A", "4B"}, Textos(rinden, "Curso"))
        Assert.Equal({"1|4A|7", "2|4B|7"}, corregidos.AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray)).OrderBy(Function(s) s))
        Assert.Equal({"Prueba 1", "Prueba red"}, Textos(prs, "Nombre").OrderBy(Function(s) s))
        ' For these two tests, the IdPrueba column holds −1 and 0 rather than the test ids.
        Assert.Equal({-1L, 0L}, Col(prs2, "IdPrueba").Select(Function(v) CLng(v)).OrderBy(Function(v) v))
        ' Only test 2, the one stored with Institucional −1, is listed.
        Assert.Equal({"Prueba red"}, Textos(prsAlc, "Nombre"))
        ' Course 1 is 4A, so Carla, who is in 4B, is absent.
        Assert.Equal({"Ana", "Beto"}, Textos(grado, "Nombre").OrderBy(Function(s) s))
        ' The manager's export labels each course with the school name from the master database.
        Dim cc As DataTable = Nothing
        ' The messages collected by this call are not checked.
        Dialogos.Cerrar(Sub() cc = ConexionDB.LoadCursosCorregidosAlcalde(Ruta, 4, 5, "Curr", 909))
        ' Client 909 gives nothing before the arrow.
        Assert.Equal({"->4A", "->4B"}, Textos(cc, "Nombre").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub CompararCursosYColegiosPorColumna()
        Dim p = Curr(1)
        Dim cursos, niveles, colegio As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         ' For the Nota column per course, 4A has Ana 7 and Beto
                                         ' 3.5, so mean 5.25, max 7 and min 3.5. 4B has only
                                         ' Carla's 2.
                                         cursos = p.getResultadosCurso(Ruta, "Nota", "7", False)
                                         niveles = p.getResultadosCurso(Ruta, "Nota", "7", True, " N1", " N2", " N3")
                                         colegio = ConexionDB.getResultadosColegio(Ruta, 1, "Nota", "7", "Curr", "Colegio")
                                     End Sub))
        Assert.Equal({"4A|5.25|7|3.5", "4B|2|2|2"}, cursos.AsEnumerable().Select(Function(r) $"{r("Curso")}|{CDbl(r("Promedio"))}|{CDbl(r("Maxima"))}|{CDbl(r("Minima"))}").OrderBy(Function(s) s))
        Assert.Equal({"4A N1", "4A N2", "4B N1"}, Textos(niveles, "Curso").OrderBy(Function(s) s))
        Assert.Equal({"Colegio", "7", "2"}, {colegio(0)("Curso").ToString(), CDbl(colegio(0)("Maxima")).ToString(), CDbl(colegio(0)("Minima")).ToString()})
        ' (7 + 3.5 + 2) / 3 = 4.1667, compared to three decimals.
        Assert.Equal(12.5 / 3, CDbl(colegio(0)("Promedio")), 3)
    End Sub

    <Fact>
    Public Sub CompararCursosYColegiosPorNivelesDeLogro()
        Dim cur, curP, col, colP As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         ' The expected counts fit each student's right answers
                                         ' over 4: Ana 100, Beto 50, Carla 25. With cuts 40 and
                                         ' 75, 4A has Beto in Medio and Ana in Alto, and 4B has
                                         ' Carla in Bajo. Only three levels are named, and the
                                         ' fourth cut is 0.
                                         cur = ConexionDB.getNivelesResultadosCurso(Ruta, "1", "7", "Curr", False, "", "", "", 3, 40, 75, 0, "Bajo", "Medio", "Alto")
                                         curP = ConexionDB.getNivelesResultadosCursoPorcentaje(Ruta, "1", "7", "Curr", False, "", "", "", 3, 40, 75, 0, "Bajo", "Medio", "Alto")
                                         ' Four levels with cuts 30, 60 and 90 put Carla's 25 in
                                         ' N1, Beto's 50 in N2, nobody in N3 and Ana's 100 in N4.
                                         col = ConexionDB.getNivelesResultadoColegio("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 4, 30, 60, 90, "N1", "N2", "N3", "N4")
                                         colP = ConexionDB.getNivelesResultadoColegioPorcentaje("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 3, 40, 75, 0, "Bajo", "Medio", "Alto")
                                     End Sub))
        Assert.Equal({"4A", "4B"}, Textos(cur, "Curso"))
        Assert.Equal({"0|1|1", "1|0|0"}, {Fila(cur, 0, "Bajo", "Medio", "Alto"), Fila(cur, 1, "Bajo", "Medio", "Alto")})
        Assert.Equal({"0|50|50", "100|0|0"}, {Fila(curP, 0, "Bajo", "Medio", "Alto"), Fila(curP, 1, "Bajo", "Medio", "Alto")})
        Assert.Equal("Colegio", col(0)("Curso"))
        Assert.Equal("1|1|0|1", Fila(col, 0, "N1", "N2", "N3", "N4"))
        Assert.Equal("33.33|33.33|33.33", Fila(colP, 0, "Bajo", "Medio", "Alto"))
        ' cut-offs with decimals go into the SQL with a point also where the culture writes a comma
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Assert.Empty(Dialogos.Cerrar(Sub()
                                             ' es-CL writes decimals with a comma. The half points
                                             ' move no student across a band, so the counts must
                                             ' equal those of the whole-number run.
                                             Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-CL")
                                             cur = ConexionDB.getNivelesResultadosCurso(Ruta, "1", "7", "Curr", False, "", "", "", 3, 40.5D, 75.5D, 0, "Bajo", "Medio", "Alto")
                                             curP = ConexionDB.getNivelesResultadosCursoPorcentaje(Ruta, "1", "7", "Curr", False, "", "", "", 3, 40.5D, 75.5D, 0, "Bajo", "Medio", "Alto")
                                             col = ConexionDB.getNivelesResultadoColegio("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 4, 30.5D, 60.5D, 90.5D, "N1", "N2", "N3", "N4")
                                             colP = ConexionDB.getNivelesResultadoColegioPorcentaje("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 3, 40.5D, 75.5D, 0, "Bajo", "Medio", "Alto")
                                         End Sub))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
        Assert.Equal({"0|1|1", "1|0|0"}, {Fila(cur, 0, "Bajo", "Medio", "Alto"), Fila(cur, 1, "Bajo", "Medio", "Alto")})
        Assert.Equal({"0|50|50", "100|0|0"}, {Fila(curP, 0, "Bajo", "Medio", "Alto"), Fila(curP, 1, "Bajo", "Medio", "Alto")})
        Assert.Equal("1|1|0|1", Fila(col, 0, "N1", "N2", "N3", "N4"))
        Assert.Equal("33.33|33.33|33.33", Fila(colP, 0, "Bajo", "Medio", "Alto"))
        ' level names with a quote or a backslash name their columns as written
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         ' The apostrophe and backslash must stay part of the
                                         ' column names that Fila reads back.
                                         curP = ConexionDB.getNivelesResultadosCursoPorcentaje(Ruta, "1", "7", "Curr", False, "", "", "", 3, 40, 75, 0, "Bajo", "D'Medio \", "Alto")
                                         col = ConexionDB.getNivelesResultadoColegio("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 4, 30, 60, 90, "N1", "N'2", "N3", "N4")
                                         colP = ConexionDB.getNivelesResultadoColegioPorcentaje("Colegio", Ruta, "1", "7", "Curr", False, "", "", "", 3, 40, 75, 0, "Bajo", "D'Medio \", "Alto")
                                     End Sub))
        Assert.Equal("0|50|50", Fila(curP, 0, "Bajo", "D'Medio \", "Alto"))
        Assert.Equal("1|1|0|1", Fila(col, 0, "N1", "N'2", "N3", "N4"))
        Assert.Equal("33.33|33.33|33.33", Fila(colP, 0, "Bajo", "D'Medio \", "Alto"))
    End Sub

    <Fact>
    Public Sub NivelesSIMCEConCuatroBandasPorNivelDeClase()
        Dim cur, curP As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         ' Only Ana and Beto have SIMCE results, both in 4A, and
                                         ' the suffixes N1 and N2 split them by level. Carla's 4B
                                         ' has no row, and the third suffix is empty.
                                         cur = ConexionDB.getNivelesResultadosCurso(Ruta, "1", "7", "SIMCE", True, " N1", " N2", "", 4, 30, 60, 90, "I", "II", "III", "IV")
                                         curP = ConexionDB.getNivelesResultadosCursoPorcentaje(Ruta, "1", "7", "SIMCE", True, " N1", " N2", "", 4, 30, 60, 90, "I", "II", "III", "IV")
                                     End Sub))
        ' Ana lands in IV and Beto in II, which matches 4 / 4 = 100 and 2 / 4 = 50 against cuts
        ' 30, 60 and 90. Each split course holds one student, so its share is 100 or 0.
        Assert.Equal({"4A N1|0|0|0|1", "4A N2|0|1|0|0"}, cur.AsEnumerable().Select(Function(r) $"{r("Curso")}|{r("I")}|{r("II")}|{r("III")}|{r("IV")}").OrderBy(Function(s) s))
        Assert.Equal({"4A N1|100", "4A N2|0"}, curP.AsEnumerable().Select(Function(r) $"{r("Curso")}|{CDbl(r("IV"))}").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub EsInstitucionalDeUnaPruebaQueNoExisteEsCero()
        ' Starting from −5 shows that the call did assign a result.
        Dim v As Long = -5
        ' Test 99 has no row, so the result is 0 and exactly one message is collected.
        Dim vistos = Dialogos.Cerrar(Sub() v = Curr(99).EsInstitucional(Ruta))
        Assert.Equal(0L, v)
        Assert.Single(vistos)
        ' Test 2 is stored with Institucional −1. This call runs outside Dialogos.Cerrar.
        Assert.Equal(-1L, Curr(2).EsInstitucional(Ruta))
    End Sub

    <Fact>
    Public Sub LogroPorHabilidadYAlumnoDeLosCursosElegidos()
        Dim p = Curr(1)
        ' Skills of test 1 in name order: Modelar with questions 3 and 4, Resolver with 1 and 2.
        Dim habs = ConexionDB.repGenESHInit(Ruta, "Habilidad", 1, "Curr")
        Assert.Equal({"Modelar", "Resolver"}, Textos(habs, "Habilidad"))
        Assert.Equal({2L, 2L}, Col(habs, "N° Preguntas").Select(Function(v) CLng(v)))
        Dim alum = Alumnos(2)
        Dim lbl As New Label With {.Text = "0"}
        ' Course 1 holds Ana 'abcd' and Beto 'abaa' against the key a b c d. For Modelar, Ana is
        ' right twice and Beto never: B 2, M 2, 2 of 4 = 50, which meets the first cut and is
        ' Medio. For Resolver both are right twice: B 4, 100, which stays Alto because only three
        ' levels are in use. The label ends at 2 students.
        ConexionDB.repGenESH(50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, Ruta, "Habilidad", p, habs, alum, 1, 1, lbl)
        Assert.Equal("2", lbl.Text)
        Assert.Equal({"2|50|2|Medio", "4|100|0|Alto"}, habs.AsEnumerable().Select(Function(r) $"{r("B")}|{CDbl(r("B (%)"))}|{r("M")}|{r("Logro")}"))
        ' The first skill, Modelar, holds its percent at index 1 and its level at index 5. Index 6
        ' holds Resolver's percent.
        Assert.Equal({"Ana|100|Alto|100|1", "Beto|0|Bajo|100|2"}, alum.AsEnumerable().Select(Function(r) $"{r(0)}|{CDbl(r(1))}|{r(5)}|{CDbl(r(6))}|{r("IdAlumno")}"))
        ' Course −1 has no students, so the call empties the student rows, sets the label to 0 and
        ' writes B back to 0. habs is overwritten, not added to.
        ConexionDB.repGenESH(50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, Ruta, "Habilidad", p, habs, alum, 1, -1, lbl)
        Assert.Equal("0", lbl.Text)
        Assert.Empty(alum.Rows)
        Assert.Equal({0L, 0L}, Col(habs, "B").Select(Function(v) CLng(v)))

        ' Per student by skill, with score, performance, grade and level.
        Dim esh = ConexionDB.repGenESHInit(Ruta, "Habilidad", 1, "Curr")
        Dim data = Alumnos(6), data2 = Alumnos(6)
        ' Indexes 25, 26, 28 and 29 carry right answers (4 and 2), percent (100 and 50), the
        ' ResultadosCurr grade (7 and 3.5) and the level. Again, 50 gives Medio.
        ConexionDB.repLogros(50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, Ruta, "Habilidad", p, esh, data, data2, 1, 1)
        Assert.Equal({"Ana|2|0|2|0|4|100|7|Alto|1", "Beto|0|2|2|0|2|50|3.5|Medio|2"},
                     data.AsEnumerable().Select(Function(r) $"{r(0)}|{r(1)}|{r(2)}|{r(5)}|{r(6)}|{CDbl(r(25))}|{CDbl(r(26))}|{CDbl(r(28))}|{r(29)}|{r("IdAlumno")}"))
        ' The skill table gets the same B counts as repGenESH gave: Modelar 2, Resolver 4.
        Assert.Equal({2L, 4L}, Col(esh, "B").Select(Function(v) CLng(v)))

        ' Area rows carry their axis labelled "(subject) axis".
        Dim areas = ConexionDB.repGenESHInit(Ruta, "Area", 1, "Curr")
        ' The subject name appears in parentheses, followed by the axis name.
        Assert.Equal({"Cálculo|(Matemática) Números", "Figuras|(Matemática) Geometría"}, areas.AsEnumerable().Select(Function(r) $"{r("Area")}|{r("Eje")}").OrderBy(Function(s) s))

        Dim logros As New DataTable
        ' With four levels, Superior is listed as well.
        ConexionDB.analisisLogros(1, logros, 4, "Bajo", "Medio", "Alto", "Superior")
        Assert.Equal({"Bajo", "Medio", "Alto", "Superior"}, Textos(logros, "Nivel"))
    End Sub

    <Fact>
    Public Sub LogroDelSostenedorSobreLaCopiaDeUnColegio()
        ' Client 1 (TalnevioDB8) holds the copy 9901 of manager test 2 with Ana 9901 and Beto 9902 in course 9901.
        BaseDatos.Nueva("TalnevioDB8")
        ' Copy 9901 has four closed questions and one open one, and each answer text carries a
        ' fifth letter. CorrAbtasCurr scores the open question 2 for Ana and 1 for Beto.
        BaseDatos.Ejecutar(Cliente1, "INSERT INTO PruebasCurr (IdPrueba, Nombre, IdRel, PregC, PregA, Institucional) VALUES (9901, 'i9 copia', 5, 4, 1, 2);
            INSERT INTO PregAbtasCurr (IdPrueba, Pregunta, PMax) VALUES (9901, 5, 2);
            INSERT INTO Cursos (IdCurso, Nombre, IdGrado) VALUES (9901, 'i9 4A', 4);
            INSERT INTO Alumnos (IdAlumno, Rut, Nombre) VALUES (9901, '990100011', 'Ana i9'), (9902, '990100022', 'Beto i9');
            INSERT INTO RelAlumCur VALUES (9901, 9901, 5, 1), (9902, 9901, 5, 1);
            INSERT INTO ResultadosCurr (IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES
              (9901, 9901, 1, 'abcdx', 6, 0, 0, 7, '2024-06-03'), (9901, 9902, 1, 'abaax', 3, 3, 0, 3.5, '2024-06-03');
            INSERT INTO CorrAbtasCurr (IdAlumno, IdPrueba, Pregunta, Puntaje) VALUES (9901, 9901, 5, 2), (9902, 9901, 5, 1);")
        ' Test 2 with one open question. Course 9901 and client "1" are passed to the calls below.
        Dim p = Curr(2, 1)
        Dim habs, alum, habs22, alum22, esh, data, data2 As DataTable
        Dim lbl As New Label With {.Text = "0"}, lbl22 As New Label With {.Text = "0"}
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                habs = ConexionDB.repGenESHInit(Ruta, "Habilidad", 2, "Curr")
                alum = Alumnos(2)
                ConexionDB.repGenESHAlcalde(Ruta, 50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, "Habilidad", p, habs, alum, 9901, 1, lbl, "1")
                habs22 = ConexionDB.repGenESHInit(Ruta, "Habilidad", 2, "Curr")
                ' repGenESHAlcalde22 gets an exigencia column set to 100 for every skill.
                habs22.Columns.Add("exigencia", GetType(Integer))
                For Each r As DataRow In habs22.Rows
                    r("exigencia") = 100
                Next
                alum22 = Alumnos(2, {"Rendimiento", "Nota"})
                ConexionDB.repGenESHAlcalde22(Ruta, 50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, "Habilidad", p, habs22, alum22, 9901, 1, lbl22, 0, 1)
                esh = ConexionDB.repGenESHInit(Ruta, "Habilidad", 2, "Curr")
                data = Alumnos(6) : data2 = Alumnos(6)
                ConexionDB.repLogrosAlcalde(1, 50, 75, 90, "Bajo", "Medio", "Alto", "Superior", 3, Ruta, "Habilidad", p, esh, data, data2, 9901, 1)
            End Sub))
        ' Resolver (questions 1, 2 and open 5 worth 2) is out of 4 points: Ana 4, Beto 3.
        Assert.Equal("2", lbl.Text)
        Assert.Equal({"Ana i9|100|100", "Beto i9|0|75"}, alum.AsEnumerable().Select(Function(r) $"{r(0)}|{CDbl(r(1))}|{CDbl(r(6))}"))
        ' Modelar: Ana 2 and Beto 0, so B 2 of 4 = 50, Medio. Resolver: 4 + 3 = 7 of 8 = 87.5,
        ' Alto.
        Assert.Equal({"2|Medio", "7|Alto"}, habs.AsEnumerable().Select(Function(r) $"{r("B")}|{r("Logro")}"))
        Assert.Equal({"Ana i9|100|9901", "Beto i9|75|9902"}, alum22.AsEnumerable().Select(Function(r) $"{r(0)}|{CDbl(r(6))}|{r("IdAlumno")}"))
        ' Ana's 6 and Beto's 3 match the B values of their ResultadosCurr rows. 3 of 6 = 50 gives
        ' Medio.
        Assert.Equal({"Ana i9|6|100|Alto|9901", "Beto i9|3|50|Medio|9902"},
                     data.AsEnumerable().Select(Function(r) $"{r(0)}|{CDbl(r(25))}|{CDbl(r(26))}|{r(29)}|{r("IdAlumno")}"))

        ' The school's own copy read across databases: local answers, institutional catalogue.
        BaseDatos.Nueva("lectorop_db42")
        BaseDatos.Ejecutar(Lectorop, "INSERT INTO Habilidades (IdHabilidad, Nombre) VALUES (9901, 'Hab i9');
            INSERT INTO RespuestasCurr (IdPrueba, Forma, Pregunta, A, B) VALUES (9901, 1, 1, 1, 0), (9901, 1, 2, 0, 1);
            INSERT INTO EjesHabsCurr (IdPrueba, Pregunta, IdHabilidad) VALUES (9902, 1, 9901), (9902, 2, 9901);")
        ' Id is the school's copy 9901 and IDInstitucional is 9902. The answers are stored under
        ' 9901, and the skill rows under 9902.
        Dim inst As New Estructuras.Prueba With {.Tipo = "Curr", .Id = 9901, .IDInstitucional = 9902, .IdDBLocal = 42, .IdDBInstitucional = 42}
        Dim ini As DataTable = Nothing
        Assert.Empty(Dialogos.Cerrar(Sub() ini = ConexionDB.repGenESHInitAlcalde("Habilidad", inst)))
        ' Questions 1 and 2 of 9902 both map to skill 9901, which gives one row with 2 questions.
        Assert.Equal({"Hab i9|2"}, ini.AsEnumerable().Select(Function(r) $"{r("Habilidad")}|{r("N° Preguntas")}"))
        ' Linking skill 9901 to OAH 9903 and to relation 5 lets the OAH report name the objective
        ' and label the skill with a subject in parentheses.
        BaseDatos.Ejecutar(Lectorop, "INSERT INTO OAH (IdOAH, Nombre) VALUES (9903, 'OAH i9'); INSERT INTO RelHabsOAH VALUES (9901, 9903);
            INSERT INTO HabsEnRel VALUES (9901, 5); INSERT INTO RelAsigGrad VALUES (5, 7, 4); UPDATE EjesHabsCurr SET IdOAH = 9903;")
        Assert.Empty(Dialogos.Cerrar(Sub() ini = ConexionDB.repGenESHInitAlcalde("OAH", inst)))
        Assert.Equal({"OAH i9|2|(Matemática) Hab i9"}, ini.AsEnumerable().Select(Function(r) $"{r("Objetivos de Aprendizaje")}|{r("N° Preguntas")}|{r("Habilidad")}"))
    End Sub

    <Fact>
    Public Sub HojaDeResultadosDelAlumnoYDistribucionDelCurso()
        Dim p = Curr(1)
        ' repAlumInit returns an array: the sheet table first, then four flags, all False for this
        ' test.
        Dim datos = ConexionDB.repAlumInit(Ruta, p)
        Dim hoja = CType(datos(0), DataTable)
        Assert.Equal({False, False, False, False}, datos.Skip(1).Cast(Of Boolean)())
        ' Sections in order: Total; objectives with Medir and Sumar, followed by Sumar's
        ' indicator; then skills with Modelar and Resolver, followed by the OAH linked to
        ' Resolver.
        Assert.Equal({"Total", "Objetivos Aprendizaje", "Medir", "Sumar", "Suma dos cifras", "Habilidades", "Modelar", "Resolver", "Argumentar"}, Textos(hoja, "Nombre"))
        ' The form colours the rows: Gray for a section, LightGray for its items, White for their children.
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False}
        For Each c As DataColumn In hoja.Columns
            dgv.Columns.Add(c.ColumnName, c.ColumnName)
        Next
        For i = 0 To hoja.Rows.Count - 1
            dgv.Rows.Add(hoja.Rows(i).ItemArray)
            Dim color = CLng(hoja(i)("Color"))
            ' Colours follow the sheet's Color column: −2 gives Empty, −1 Gray, 0 LightGray, and
            ' any other value White.
            dgv.Rows(i).DefaultCellStyle.BackColor = If(color = -2, System.Drawing.Color.Empty, If(color = -1, System.Drawing.Color.Gray, If(color = 0, System.Drawing.Color.LightGray, System.Drawing.Color.White)))
        Next
        Dim corte As New DataTable
        corte.Columns.Add() : corte.Columns.Add()
        corte.Rows.Add(50, 75)
        Dim nombres As New DataTable
        nombres.Columns.Add() : nombres.Columns.Add() : nombres.Columns.Add()
        nombres.Rows.Add("Bajo", "Medio", "Alto")
        ' The answers 'abaa' are scored against the key a b c d with cuts 50 and 75.
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.repAlum(3, corte, nombres, nombres, Ruta, p, dgv, "abaa", 1, 2)))
        ' Total has 2 right and 2 wrong, 50, which meets the first cut and is Medio. Medir and
        ' Modelar (questions 3, 4) get 0 right and Bajo. Sumar, Resolver and Argumentar (questions
        ' 1, 2) get 2 right, and Suma dos cifras (question 1) gets 1, all at 100 and Alto. Gray
        ' section rows are filtered out. Cells 1, 2, 3, 7 and 8 hold name, right, wrong, percent
        ' and level.
        Assert.Equal({"Total|2|2|50|Medio", "Medir|0|2|0|Bajo", "Sumar|2|0|100|Alto", "Suma dos cifras|1|0|100|Alto", "Modelar|0|2|0|Bajo", "Resolver|2|0|100|Alto", "Argumentar|2|0|100|Alto"},
                     dgv.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.DefaultCellStyle.BackColor <> System.Drawing.Color.Gray).
                         Select(Function(r) $"{r.Cells(1).Value}|{CDec(r.Cells(2).Value)}|{CDec(r.Cells(3).Value)}|{CDec(r.Cells(7).Value)}|{r.Cells(8).Value}"))

        ' University tests list each area under its axis of EjesUniversitario.
        Dim uni = ConexionDB.repAlumInit(Ruta, New Estructuras.Prueba With {.Tipo = "Universitario", .Id = 1, .Formas = 1})
        ' The area Matrices follows its axis, Álgebra U, under Ejes.
        Assert.Equal({"Total", "Ejes", "Álgebra U", "Matrices"}, Textos(CType(uni(0), DataTable), "Nombre"))

        Dim graf = ConexionDB.getDataGrafCurso(Ruta, 1, 1, "Curr")
        ' Grade bands one point wide run from 1 to 7. Course 1 puts Beto's 3.5 in 3-4 and Ana's 7
        ' in 6-7.
        Assert.Equal({"1-2", "2-3", "3-4", "4-5", "5-6", "6-7"}, Textos(graf, "Rango"))
        Assert.Equal({0, 0, 1, 0, 0, 1}, Col(graf, "Total").Select(Function(v) CInt(v)))
    End Sub
End Class
