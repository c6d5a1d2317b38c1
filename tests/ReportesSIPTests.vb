''' <summary>SIP and Jaldavia reports, PSU essay reports and schools compared by course name (ConexionDB.58, 61, 63, 64).</summary>
Public Class ReportesSIPTests
    ''' <summary>
    ''' Built once, when the class is first used. Every fact reads this one fixture database through
    ''' Cn.
    ''' </summary>
    Private Shared ReadOnly Cn As String = Escuela()
    ''' <summary>
    ''' Student ids passed to the report calls. Beto is inactive and has no ResultadosCurr row, so
    ''' he is the case with no result. Eva is the only student of 1B, so she shows up only in
    ''' school-wide figures.
    ''' </summary>
    Private Const Ana = 1, Luis = 2, Eva = 3, Beto = 9

    ''' <summary>
    ''' 1A (5): Ana (enrolled twice), Luis, Sara and the inactive Beto; 1B (6): Eva. Curr test 10 with axes and objectives,
    ''' PSU essays 30-33, and Curr test 12 taken in the courses "4 Medio A Norte" (7), "4 Medio B Norte" (8) and "4 Medio A Sur" (9).
    ''' </summary>
    Private Shared Function Escuela() As String
        ' BaseDatos.Nueva makes the named database and returns the connection text. Ejecutar and
        ' every ConexionDB call below take that text.
        Dim cn = BaseDatos.Nueva("t_i10_sip")
        ' Ana has two RelAlumCur rows for course 5, yet the expected tables list her once. Config
        ' sets the cut-offs 40, 60 and 80 that the Jaldavia fact reads. In RespuestasPSU, question
        ' 1 of test 30 is marked A in form 1 and C in form 2, and question 2 has no option marked.
        BaseDatos.Ejecutar(cn, "INSERT INTO Cursos(IdCurso, Nombre, IdGrado) VALUES (5, '1A', 1), (6, '1B', 1), (7, '4 Medio A Norte', 12), (8, '4 Medio B Norte', 12), (9, '4 Medio A Sur', 12);
            INSERT INTO Alumnos(IdAlumno, Rut, Nombre, Activo) VALUES (1, '1', 'Ana', 1), (2, '2', 'Luis', 1), (3, '3', 'Eva', 1), (4, '4', 'Sara', 1), (9, '9', 'Beto', 0),
              (11, '11', 'Olga', 1), (12, '12', 'Pedro', 1), (13, '13', 'Rosa', 1), (14, '14', 'Tomas', 1), (15, '15', 'Ugo', 1);
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 5, 1), (1, 5, 2), (2, 5, 1), (4, 5, 1), (9, 5, 1), (3, 6, 1), (11, 7, 1), (12, 7, 1), (13, 7, 1), (15, 8, 1), (14, 9, 1);
            INSERT INTO ResultadosCurr(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES
              (10, 1, 1, 'abca', 4, 0, 1, 6, NOW()), (10, 2, 1, 'bbcd', 1, 3, 1, 2, NOW()), (10, 4, 1, 'cacb', 3, 2, 0, 5, NOW()), (10, 3, 1, 'abcd', 2, 2, 1, 4, NOW()),
              (12, 11, 1, 'aaaaaaaaaaaaaacaadbb', 30, 10, 10, 5, NOW()), (12, 12, 1, 'aaaaaaaaaaaaaacaadac', 40, 10, 0, 6, NOW()),
              (12, 13, 1, 'bbbbbbbbbbbbbbbbbbbb', 20, 20, 10, 4, NOW()), (12, 15, 1, 'b', 10, 0, 0, 7, NOW()), (12, 14, 1, 'b', 10, 10, 0, 4, NOW());
            INSERT INTO PruebasCurr(IdPrueba, Nombre) VALUES (10, 'Mat 1'), (12, 'Optimetría');
            INSERT INTO OAE(IdOAE, Nombre, Detalle) VALUES (2, 'OA 1', 'Contar'), (3, 'OA 2', 'Sumar');
            INSERT INTO EjesHabsCurr(IdPrueba, Pregunta, IdEje, IdOAE) VALUES (10, 1, 2, 2), (10, 2, 3, 3), (10, 3, 2, 2), (10, 4, 2, 3);
            INSERT INTO DetalleAlumnoCurr(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES
              (10, 1, 1, 2, 3, 3), (10, 1, 1, 3, 1, 1), (10, 2, 1, 2, 1, 3), (10, 2, 1, 3, 0, 1), (10, 4, 1, 2, 2, 3), (10, 4, 1, 3, 0, 1), (10, 3, 1, 2, 3, 3);
            UPDATE Config SET Corte1 = 40, Corte2 = 60, Corte3 = 80;
            INSERT INTO PruebasPSU(IdPrueba, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno) VALUES
              (30, 'Lenguaje', 1, 1, NOW(), 2, 1, 60, 100, 2024), (31, 'Matemática', 2, 1, NOW(), 1, 1, 60, 100, 2024), (32, 'Historia', 3, 1, NOW(), 1, 1, 60, 100, 2024), (33, 'Biología', 4, 1, NOW(), 1, 1, 60, 100, 2024);
            INSERT INTO ResultadosPSU(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, PS, Fecha) VALUES
              (30, 4, 1, '', 14, 0, 0, 0, 510, NOW()), (30, 2, 1, '', 13, 0, 0, 0, 480, NOW()), (30, 1, 1, '', 30, 10, 5, 0, 620, NOW()), (30, 3, 1, '', 20, 0, 0, 0, 430, NOW()),
              (31, 1, 1, '', 40, 0, 0, 0, 700, NOW()), (32, 2, 1, '', 25, 0, 0, 0, 500, NOW()), (33, 1, 1, '', 20, 0, 0, 0, 550, NOW());
            INSERT INTO DetalleAlumnoPSU(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (30, 1, 1, 2, 12, 20);
            INSERT INTO RespuestasPSU(IdPrueba, Forma, Pregunta, C) VALUES (30, 2, 1, 1);
            INSERT INTO RespuestasPSU(IdPrueba, Forma, Pregunta, A) VALUES (30, 1, 1, 1), (30, 1, 2, 0)")
        Return cn
    End Function

    ''' <summary>Each row's cells joined by "|", rows joined by ";".</summary>
    Private Shared Function Texto(dt As DataTable) As String
        ' DBNull prints as an empty string, so a missing result shows as an empty cell between
        ' bars, as in "30|40||20|". Decimal and Double values keep at most two decimals, so 1610 /
        ' 3 prints as 536.67.
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("0.##"), v.ToString())))))
    End Function

    <Fact>
    Public Sub ResumenPSUPorCursoYColegio()
        Dim curso, bmaCurso, bmaColegio, ordenados As DataTable, prom As Integer
        ' Dialogos.Cerrar runs the block and returns what it collected. The fact requires that
        ' these calls collect nothing.
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                curso = ConexionDB.SIPPSUResultadoCurso(Cn, "PSU", "30", "5")
                prom = ConexionDB.SIPPSUResultadoCursoenPSU(Cn, "30", "5")
                bmaCurso = ConexionDB.BajoMedioAltoCursoA(Cn, "PSU", "30", "5", 45)
                bmaColegio = ConexionDB.BajoMedioAltoColegioA(Cn, "PSU", "30", 45)
                ' Rows come in ascending order of right answers: Luis 13, Sara 14, Ana 30. Their
                ' PSU scores of 480, 510 and 620 give the same order, so this fixture cannot tell
                ' the two orderings apart.
                ordenados = ConexionDB.SIPAlumnosOrdenados(Cn, "PSU", "30", "5")
            End Sub))
        ' Ana 620, Luis 480, Sara 510; Eva (1B) 430.
        Assert.Equal("1A|536.67|1|1|1|0|3", Texto(curso))
        ' (620 + 480 + 510) / 3 = 536.67, returned as the whole number 537.
        Assert.Equal(537, prom)
        Assert.Equal("1|1|1|3", Texto(bmaCurso))
        ' The school-wide counts add Eva's 430 from 1B, which gives 4 students against the
        ' course's 3.
        Assert.Equal("1|1|2|4", Texto(bmaColegio))
        Assert.Equal("Luis|2|13;Sara|4|14;Ana|1|30", Texto(ordenados))
    End Sub

    <Fact>
    Public Sub ResultadosPorEjeYPreguntasPorObjetivo()
        Dim curso, colegio, alumno, preguntas, categorias, descripcion As DataTable
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Several axes are passed as one comma-separated text.
                curso = ConexionDB.SIPESHCurso(Cn, "Curr", "10", "5", "1", "2, 3")
                colegio = ConexionDB.SIPESHColegio(Cn, "Curr", "10", "1", "2, 3")
                alumno = ConexionDB.SIPESHAlumno(Cn, "Curr", "10", "5", "1", "2, 3", CStr(Ana))
                preguntas = ConexionDB.SIPESHPreguntas(Cn, "Curr", "10", "Eje", "2")
                categorias = ConexionDB.SIPCategoriasPreguntas(Cn, "Curr", "10")
                descripcion = ConexionDB.SIPCategoriasDescripcion(Cn, "Curr", "10")
            End Sub))
        ' Right answers over axes 2 and 3: Ana 4, Luis 1, Sara 2 of 4; Eva (1B) 3 of 3.
        Assert.Equal("2.33|4|1|4|3", Texto(curso))
        ' Across the school, Eva's 3 joins the course's values: (4 + 1 + 2 + 3) / 4 = 2.5, while
        ' the max of 4 and the min of 1 stay. The fourth field is left out of the comparison.
        Dim c = Texto(colegio).Split("|"c)
        Assert.Equal({"2.5", "4", "1", "4"}, {c(0), c(1), c(2), c(4)})
        Assert.Equal("4|4|1", Texto(alumno))
        ' In EjesHabsCurr, axis 2 holds questions 1, 3 and 4. The list has a space before each
        ' number and is followed by its count.
        Assert.Equal("2| 1, 3, 4|3", Texto(preguntas))
        ' Grouped by OAE: OA 1 (id 2) covers questions 1 and 3, and OA 2 (id 3) covers questions 2
        ' and 4.
        Assert.Equal("2|OA 1| 1, 3;3|OA 2| 2, 4", Texto(categorias))
        Assert.Equal("OA 1|Contar;OA 2|Sumar", Texto(descripcion))
    End Sub

    <Fact>
    Public Sub RendimientoPorPregunta()
        Dim curso, colegio, respuestas As DataTable, marca, sinResultado As String
        ' The collected messages are kept in vistos because Beto's lookup is expected to produce
        ' one.
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ' Ana's answer text is 'abca'. Its second letter comes back upper-cased as "B".
                marca = ConexionDB.SIPContestoAlumnoPregunta(Cn, "Curr", "10", CStr(Ana), "2")
                curso = ConexionDB.SIPRendimientoPreguntaCurso(Cn, "Curr", "10", "5", "B", "2")
                colegio = ConexionDB.SIPRendimientoPreguntaColegio(Cn, "Curr", "10", "B", "2")
                respuestas = ConexionDB.LoadRespuestasAlumnosCurso(Cn, "Curr", 10, 5)
                sinResultado = ConexionDB.SIPContestoAlumnoPregunta(Cn, "Curr", "10", CStr(Beto), "2")
            End Sub)
        Assert.Equal("B", marca)
        ' For question 2 answered B in 1A, Ana 'abca' and Luis 'bbcd' count and Sara 'cacb' does
        ' not, giving 2 of 3. Adding Eva's 'abcd', the school gives 3 of 4.
        Assert.Equal("2|3", Texto(curso))
        Assert.Equal("3|4", Texto(colegio))
        ' Only students of course 5 who have a result appear, so Eva and Beto are absent. Each row
        ' holds answers, form, student id and name, in id order.
        Assert.Equal("abca|1|1|Ana;bbcd|1|2|Luis;cacb|1|4|Sara", Texto(respuestas))
        Assert.Equal("", sinResultado)
        ' Beto has no ResultadosCurr row, so the lookup returns an empty string. Exactly one
        ' message is collected, and it begins with "Error: " twice.
        Assert.StartsWith("Error: Error: ", vistos.Single())
    End Sub

    <Fact>
    Public Sub NivelesJaldaviaConLosCortesDelColegio()
        Dim alumnos, niveles As DataTable
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                Dim conf = ConexionDB.LoadConfigJaldavia(Cn).Rows(0)
                ' Cut-offs come from the Config row set to 40, 60 and 80. The expected
                ' performances equal right answers over 5: Ana 4 gives 80, Luis 1 gives 20, Sara 3
                ' gives 60.
                alumnos = ConexionDB.JaldaviaAlumnosOrdenados(Cn, "Curr", "10", "5", 5, conf("Corte1"), conf("Corte2"), conf("Corte3"))
                niveles = ConexionDB.NivelesJaldaviaCursos(Cn, "Curr", "10", "5", 5, conf("Corte1"), conf("Corte2"), conf("Corte3"))
            End Sub))
        ' A value equal to a cut-off lands in the upper band. Ana's 80 meets Corte3 and is Muy
        ' Bueno, Sara's 60 meets Corte2 and is Bueno, and Luis's 20 is below Corte1. Rows come in
        ' name order.
        Assert.Equal({"Ana|80|Muy Bueno", "Luis|20|Insuficiente", "Sara|60|Bueno"}, alumnos.Rows.Cast(Of DataRow).Select(Function(r) r("Nombre") & "|" & r("Rendimiento").ToString & "|" & r("Rango")))
        ' Band counts run from lowest to highest, followed by the total: one Insuficiente, none in
        ' the second band, one Bueno, one Muy Bueno, and 3 students.
        Assert.Equal("1|0|1|1|3", Texto(niveles))
    End Sub

    <Fact>
    Public Sub EnsayosPSUDeAlumnoCursoYColegio()
        Dim alumno, colegio, delCurso, conMat As DataTable
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ' Five test ids are passed. Ana has no result in 32 and test 34 has no rows, so
                ' those columns stay empty.
                alumno = ConexionDB.SIPPSUAlumnoResultado(Cn, Ana, "30", "31", "32", "33", "34")
                colegio = ConexionDB.AlumnosEnsayosPAraColegio(Cn, "30, 31, 32, 33", 5, 30, 31, 32, 33, 0, 0, 510, 600, 500, 500, 0, 0)
                delCurso = ConexionDB.loadAlumnosId(Cn, 5)
                conMat = ConexionDB.loadAlumnosIdPruebaCursoPSU(Cn, 5, 31)
                ' The school mean of test 30 is (510 + 480 + 620 + 430) / 4 = 510, over 4
                ' students.
                Assert.Equal({510, 4}, {ConexionDB.PromedioColegioPRuebaPSU(Cn, 30), ConexionDB.CantidadColegioPRuebaPSU(Cn, 30)})
                ' Ana's only DetalleAlumnoPSU row for axis 2 has B 12 of T 20. That gives 12 right
                ' and 20 − 12 = 8 wrong.
                Assert.Equal({12, 8}, {ConexionDB.PromedioAlunoPRuebaPSUEje(Cn, 30, Ana, 2), ConexionDB.PromedioMalAlunoPRuebaPSUEje(Cn, 30, Ana, 2)})
                ' Luis has no result in test 31, which yields −1.
                Assert.Equal({30, -1}, {ConexionDB.BuenasAlumnoEnPrueba(Cn, 30, Ana), ConexionDB.BuenasAlumnoEnPrueba(Cn, 31, Luis)})
                ' Question 1 reads form 1 unless a form is given: form 1 marks A and form 2 marks
                ' C. Question 2 has no option marked and gives "O".
                Assert.Equal({"A", "C", "O"}, {ConexionDB.RespuestaPreguntaPSU(Cn, 30, 1), ConexionDB.RespuestaPreguntaPSU(Cn, 30, 1, 2), ConexionDB.RespuestaPreguntaPSU(Cn, 30, 2)})
            End Sub)
        Assert.Empty(vistos)
        Assert.Equal("Buenas|30|40||20|;Malas|10|0||0|;Omitidas|5|0||0|;Puntaje|620|700||550|", Texto(alumno))
        ' Names come upper-cased. Each score is followed by its difference from the reference
        ' passed for that test: Ana 620 − 510 = 110, 700 − 600 = 100, 550 − 500 = 50; Luis 480 −
        ' 510 = −30, 500 − 500 = 0; Sara 510 − 510 = 0.
        Assert.Equal("1|ANA|620|110|700|100|||550|50|B;1|LUIS|480|-30|||500|0|||;1|SARA|510|0|||||||", Texto(colegio))
        ' Beto, the only inactive student of course 5, is absent, and Ana appears once despite her
        ' two enrolments.
        Assert.Equal("1|1|Ana;2|2|Luis;4|4|Sara", Texto(delCurso))
        ' Only Ana has a result in test 31.
        Assert.Equal("1|1|Ana", Texto(conMat))
    End Sub

    <Fact>
    Public Sub ColegiosComparadosPorElNombreDelCurso()
        Dim colegios, cursos, porPuntaje, porNombre, sobre2, promedio As DataTable
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                colegios = ConexionDB.loadColegios(Cn, 12)
                cursos = ConexionDB.loadCursosDeColegiosPrueba(Cn, 12, "Norte")
                ' Performance equals right answers over right + wrong + omitted: Pedro 40 / 50 =
                ' 80, Olga 30 / 50 = 60, Rosa 20 / 50 = 40. Ugo, in course 8, is not included.
                porPuntaje = ConexionDB.loadAlumnos2CursosDeColegiosPruebaordenPuntaje(Cn, 12, 7, 0)
                porNombre = ConexionDB.loadAlumnos2CursosDeColegiosPrueba(Cn, 12, 7, 0)
                sobre2 = ConexionDB.loadAlumnos2CursosDeColegiosPruebaordenPuntajesobre2(Cn, 12, 7, 0)
                promedio = ConexionDB.PromedioCursoColegioM(Cn, 12, 7, 0)
            End Sub))
        ' The names match the last word of the grade 12 course names.
        Assert.Equal("Norte;Sur", Texto(colegios))
        Assert.Equal("4 Medio A N|7;4 Medio B N|8", Texto(cursos))
        Assert.Equal({"Pedro|80", "Olga|60", "Rosa|40"}, porPuntaje.Rows.Cast(Of DataRow).Select(Function(r) r("Alumno") & "|" & r("Rendimiento").ToString))
        Assert.Equal({"Olga", "Pedro", "Rosa"}, porNombre.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Alumno"))))
        ' Rosa does not appear, and the rows come in descending order of suma.
        Assert.Equal({"Pedro|4", "Olga|2"}, sobre2.Rows.Cast(Of DataRow).Select(Function(r) r("Alumno") & "|" & r("suma").ToString))
        ' There are 3 students, with mean (80 + 60 + 40) / 3 = 60.
        Assert.Equal("3|60", Texto(promedio))
    End Sub
End Class
