''' <summary>History of courses and students across several tests (Funciones.reporta*, ConexionDB.getCursos/hist*/loadESHHist*).</summary>
Public Class HistorialTests

    ''' <summary>Courses 1A (5) and 1B (6) of grade 1, subject relation 1; Ana (level 1) and Luis (level 2) in 1A, Eva in 1B.</summary>
    Private Shared Function Escuela(nombre As String) As String
        Dim cn = BaseDatos.Nueva(nombre)
        BaseDatos.Ejecutar(cn, "REPLACE INTO Asignaturas(IdAsignatura, Nombre) VALUES (7, 'Matemática');
            INSERT INTO RelAsigGrad(IdRel, IdAsignatura, IdGrado) VALUES (1, 7, 1);
            INSERT INTO Cursos(IdCurso, Nombre, IdGrado) VALUES (5, '1A', 1), (6, '1B', 1);
            INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'Ana'), (2, '2', 'Luis'), (3, '3', 'Eva');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (1, 5, 1, 1), (2, 5, 1, 2), (3, 6, 1, 1)")
        Return cn
    End Function

    Private Shared Function Pruebas(ParamArray ids As Long()) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Long))
        dt.Columns.Add("Fecha", GetType(Date))
        For i = 0 To ids.Length - 1
            dt.Rows.Add(ids(i), New Date(2024, 6 - i, 1))
        Next
        Return dt
    End Function

    Private Shared Function Cursos() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("IdCurso")
        dt.Rows.Add(5)
        dt.Rows.Add(6)
        Return dt
    End Function

    ''' <summary>Row label, then the test columns in table order ("" for an empty cell).</summary>
    Private Shared Function Filas(dt As DataTable, etiqueta As String, desde As Integer) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(etiqueta)) & ":" & String.Join("|", Enumerable.Range(desde, dt.Columns.Count - desde).Where(Function(i) dt.Columns(i).ColumnName <> "Cliente").Select(Function(i) r(i).ToString()))).ToArray()
    End Function

    <Fact>
    Public Sub HistorialDeCursosYAlumnosEnVariasPruebas()
        Dim cn = Escuela("t_i10_hist")
        ' Test 10 is the later one, so the columns come out as 11, 10.
        BaseDatos.Ejecutar(cn, "INSERT INTO PruebasCurr(IdPrueba, Nombre, IdRel) VALUES (10, 'P1', 1), (11, 'P2', 1);
            INSERT INTO ResultadosCurr(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES
              (10, 1, 1, '', 0, 0, 0, 6.0, NOW()), (10, 2, 1, '', 0, 0, 0, 4.5, NOW()), (10, 3, 1, '', 0, 0, 0, 5.0, NOW()),
              (11, 1, 1, '', 0, 0, 0, 5.0, NOW()), (11, 2, 1, '', 0, 0, 0, 4.0, NOW()), (11, 3, 1, '', 0, 0, 0, 3.0, NOW());
            INSERT INTO DetalleAlumnoCurr(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES
              (10, 1, 1, 2, 3, 4), (10, 2, 1, 2, 1, 4), (10, 3, 1, 2, 2, 4), (10, 1, 1, 3, 1, 2), (10, 2, 1, 3, 2, 2),
              (11, 1, 1, 2, 4, 4), (11, 2, 1, 2, 2, 4);
            INSERT INTO Ejes(IdEje, Nombre) VALUES (2, 'Números'), (3, 'Álgebra');
            INSERT INTO Subejes(IdSubeje, Nombre) VALUES (4, 'Fracciones');
            INSERT INTO Habilidades(IdHabilidad, Nombre) VALUES (5, 'Resolver');
            INSERT INTO EjesHabsCurr(IdPrueba, Pregunta, IdEje, IdSubeje, IdHabilidad) VALUES (10, 1, 2, 4, 5), (11, 1, 3, 4, 5)")
        Dim pr = Pruebas(10, 11)
        Dim general, detalle, alumnos, alumnosDet, esh As DataTable
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                general = Funciones.reportaCurso(0, cn, pr, "Curr", "", "", "", 1, 0, "", Cursos())
                detalle = Funciones.reportaCurso(1, cn, pr, "Curr", " N1", " N2", " N3", 1, 1, "2", Cursos())
                alumnos = Funciones.reportaAlumno(0, cn, pr, "Curr", "", "", "", 1, 0, "", 5, 0)
                alumnosDet = Funciones.reportaAlumno(1, cn, pr, "Curr", "", "", "", 1, 4, "2, 3", 5, 0)
                esh = ConexionDB.loadESHHist(cn, pr, "Curr", False)
            End Sub))
        Assert.Equal({"Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre", "11", "10"}, general.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"1A:4.5|5.3", "1B:3|5"}, Filas(general, "Curso", 5))
        Assert.Equal({"1A N1:100|75", "1A N2:50|25", "1B N1:|50"}, Filas(detalle, "Curso", 5))
        Assert.Equal({"Ana:5|6", "Luis:4|4.5"}, Filas(alumnos, "Nombre", 2))
        ' Ids 2 and 3 together in test 10: Ana 4 of 6, Luis 3 of 6.
        Assert.Equal({"Ana:100|66.7", "Luis:50|50"}, Filas(alumnosDet, "Nombre", 2))
        Assert.Equal({"Álgebra:1", "Números:1", "Fracciones:2", "Resolver:3"}, esh.Rows.Cast(Of DataRow).Select(Function(r) r("ESH") & ":" & r("Tipo").ToString))
    End Sub

    <Fact>
    Public Sub HistorialAlcaldePTUBuscaLasPruebasPorSuIdInstitucional()
        Dim cn = Escuela("t_i10_hist_ptu")
        BaseDatos.Ejecutar(cn, "INSERT INTO DistEnsayosPTU(IdEnsayo, IdRel) VALUES (1, 1);
            INSERT INTO PruebasPTU(IdPrueba, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, Institucional) VALUES
              (20, 'PTU 1', 1, 1, NOW(), 1, 1, 60, 100, 2024, 200), (21, 'PTU 2', 1, 1, NOW(), 1, 1, 60, 100, 2024, 210);
            INSERT INTO ResultadosPTU(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, PC, PS, P, Fecha) VALUES
              (20, 1, 1, '', 0, 0, 0, 0, 0, 600, 0, NOW()), (20, 2, 1, '', 0, 0, 0, 0, 0, 515, 0, NOW()),
              (21, 1, 1, '', 0, 0, 0, 0, 0, 700, 0, NOW()), (20, 3, 1, '', 0, 0, 0, 0, 0, 450, 0, NOW())")
        Dim cursosT, alumnos As DataTable
        ' Client 0 is in no master database, so its name comes back empty after a message.
        Dim vistos = Dialogos.Cerrar(
            Sub()
                cursosT = Funciones.reportaCursoAlcalde(0, cn, Pruebas(200, 210), "PTU", "", "", "", 1, 0, "", Cursos(), 0)
                alumnos = Funciones.reportaAlumnoAlcalde(0, cn, Pruebas(200, 210), "PTU", "", "", "", 1, 0, "", 5, 0, 0)
            End Sub)
        Assert.All(vistos, Sub(v) Assert.StartsWith("Error: Se produjo un error al cargar Nombre de Cliente", v))
        Assert.Equal({"->1A:700.0|557.5", "->1B:|450.0"}, Filas(cursosT, "Curso", 5))
        Assert.Equal({"Ana:600|700", "Luis:515|"}, Filas(alumnos, "Nombre", 2))
    End Sub

    <Fact>
    Public Sub LoadESHHistNEWBuscaCadaPruebaEnSuBase()
        ' The code names the schemas galrilor_db<N>: 1010 is the school, 1011 the manager's.
        Dim local = BaseDatos.Nueva("galrilor_db1010"), alcalde = BaseDatos.Nueva("galrilor_db1011")
        BaseDatos.Ejecutar(local, "INSERT INTO PruebasCurr(IdPrueba, Nombre, IdRel, IdProfesor, Fecha, Institucional) VALUES (10, 'Local', 1, 1, NOW(), -1), (11, 'Inst', 1, 1, NOW(), 300);
            INSERT INTO ResultadosCurr(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES (10, 1, 1, '', 0, 0, 0, 5, NOW()), (11, 1, 1, '', 0, 0, 0, 5, NOW());
            INSERT INTO Ejes(IdEje, Nombre) VALUES (2, 'Números');
            INSERT INTO EjesHabsCurr(IdPrueba, Pregunta, IdEje) VALUES (10, 1, 2)")
        BaseDatos.Ejecutar(alcalde, "INSERT INTO Ejes(IdEje, Nombre) VALUES (3, 'Álgebra');
            INSERT INTO EjesHabsCurr(IdPrueba, Pregunta, IdEje) VALUES (300, 1, 3)")
        Dim esh As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub() esh = ConexionDB.loadESHHistNEW(local, Pruebas(10, 11), "Curr", False, 1010, 1011)))
        Assert.Equal({"Álgebra:1", "Números:1", "Transversal:3"}, esh.Rows.Cast(Of DataRow).Select(Function(r) r("ESH") & ":" & r("Tipo").ToString))
    End Sub
End Class
