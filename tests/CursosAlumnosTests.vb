''' <summary>Courses, students (school and master database), their lookup by rut and their levels.</summary>
Public Class CursosAlumnosTests
    ''' <summary>
    ''' Connection string for the master database that every school database shares. Tests that
    ''' create web accounts reset it with LimpiarMaster before and after, and read its Alumnos and
    ''' RelAlumClien tables directly. A shared reset like this works only because the assembly turns
    ''' off parallel test runs.
    ''' </summary>
    Private Const Master As String = BaseDatos.Sys & "Database=main_db;"
    ''' <summary>
    ''' Matches the IdCurso that Escuela inserts. VB names are case-insensitive, so the lowercase
    ''' curso used in the tests is this constant.
    ''' </summary>
    Private Const Curso As Integer = 5
    ''' <summary>
    ''' addAlumnos accepts both ruts. A rut that differs from Rut1 only in its last character is
    ''' rejected with -1 in AlumnoConRutInvalidoORepetido.
    ''' </summary>
    Private Const Rut1 As String = "555000014", Rut2 As String = "555000022"

    ''' <summary>A school database with course 1A (IdCurso 5, grade 1) whose grade has subjects IdRel 1 and 2.</summary>
    Private Shared Function Escuela(nombre As String) As String
        ' Nueva returns the connection string of a school database for this name, and the fixture
        ' rows below are written to it.
        Dim cn = BaseDatos.Nueva(nombre)
        ' Subjects use REPLACE so a duplicate key does not fail the batch if the new database
        ' already holds ids 6 or 7. IdRel 3 ties subject 7 to grade 2, which gives the grade
        ' queries a link outside course 5's grade.
        BaseDatos.Ejecutar(cn, "REPLACE INTO Asignaturas(IdAsignatura, Nombre) VALUES (6, 'Lenguaje'), (7, 'Matemática');
            INSERT INTO RelAsigGrad(IdRel, IdAsignatura, IdGrado) VALUES (1, 6, 1), (2, 7, 1), (3, 7, 2);
            INSERT INTO Cursos(IdCurso, Nombre, IdGrado) VALUES (5, '1A', 1)")
        Return cn
    End Function

    ''' <summary>The levels grid a form hands over: cell 1 = IdRel, cell 3 = IdNivel.</summary>
    Private Shared Function Niveles(ParamArray filas As Integer()()) As DataGridView
        ' With AllowUserToAddRows left on, the grid would carry a blank trailing row that would be
        ' read as one more level row. ColumnCount 4 makes cells 0 to 3 exist.
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False, .ColumnCount = 4}
        For Each f In filas
            ' Each pair becomes one row. For example, Niveles({1, 2}, {2, 3}) gives rel 1 at level
            ' 2 and rel 2 at level 3. Cells 0 and 2 are fillers.
            dgv.Rows.Add("asig", f(0), "", f(1))
        Next
        Return dgv
    End Function

    Private Shared Sub LimpiarMaster()
        ' Rebuilds main_db from the master.sql script, which drops the accounts and client links
        ' left by earlier tests.
        BaseDatos.Nueva("main_db", "master.sql")
    End Sub

    <Fact>
    Public Sub CursosSeCreanEditanListanYBorran()
        Dim cn = BaseDatos.Nueva("t_i5_cursos")
        ' Two links of subject 7, to grades 1 and 2, so loadGrados(cn, 7) has rows for its second
        ' table.
        BaseDatos.Ejecutar(cn, "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (7, 1), (7, 2)")
        Dim lista, listaV, cur As DataTable, grados, gradosAsig As DataSet
        ' Cerrar runs the block, dismisses every message box and returns each one's "title: text".
        ' The only message expected here is the duplicate-name one.
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ConexionDB.addCursos("1A", 1, cn)
                ConexionDB.addCursos("2A", 2, cn)
                ' A course name already in use is refused with a message even for another grade,
                ' and nothing is written. The count of 1 after the first delete confirms this.
                ConexionDB.addCursos("1A", 3, cn)
                ' This lookup yields a single id only because the third insert was refused.
                Dim id = CInt(BaseDatos.Valor(cn, "SELECT IdCurso FROM Cursos WHERE Nombre = '1A'"))
                ConexionDB.updateCursos("1B", 1, id, cn)
                ' Deactivating 2A separates the two loaders: loadCursos returns only the active
                ' 1B, while loadCursosV returns both courses.
                BaseDatos.Ejecutar(cn, "UPDATE Cursos SET Activo = 0 WHERE Nombre = '2A'")
                lista = ConexionDB.loadCursos(cn)
                listaV = ConexionDB.loadCursosV(cn)
                cur = ConexionDB.loadCur(cn, 1)
                ' With 0, loadGrados returns 12 rows in one table. With subject 7 it returns two
                ' tables of 10 and 2 rows, and the 2 equals the links added above.
                grados = ConexionDB.loadGrados(cn, 0)
                gradosAsig = ConexionDB.loadGrados(cn, 7)
                ' The id overload deletes one course and leaves 2A. The overload that takes only
                ' the connection then empties Cursos.
                ConexionDB.delCursos(id, cn)
                Assert.Equal(1L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Cursos")))
                ConexionDB.delCursos(cn)
            End Sub)
        Assert.Equal({"Doble Ingreso: El nombre del curso ya ha sido ingresado. Intente nuevamente con otro nombre."}, vistos)
        Assert.Equal("1B", lista.Rows.Cast(Of DataRow).Single()("Curso"))
        Assert.Equal({"1B", "2A"}, listaV.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Curso"))))
        Assert.Equal("1B", cur.Rows.Cast(Of DataRow).Single()("Nombre"))
        Assert.Equal(12, grados.Tables(0).Rows.Count)
        Assert.Equal({10, 2}, {gradosAsig.Tables(0).Rows.Count, gradosAsig.Tables(1).Rows.Count})
        Assert.Equal(0L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Cursos")))
    End Sub

    <Fact>
    Public Sub AlumnoSeCreaConCuentaWebSeEditaSeConsultaYSeBorra()
        ' addAlumnos with the account flag writes to the master database, so it must start with no
        ' accounts from earlier tests.
        LimpiarMaster()
        Dim cn = Escuela("t_i5_alumnos")
        Dim id, id2 As Long, todos, todosV, delCurso, porGrado As DataTable
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ' The final True asks for a master web account linked to client 42. The return
                ' value is the new IdAlumno, which the lookups below convert to Integer.
                id = ConexionDB.addAlumnos(Rut1, "Ana Soto", Niveles({1, 2}, {2, 3}), curso, cn, "t_i5_ana@correo.example", 42, True)
                ' False means no master account is made, as the count of 0 for Rut2 in the master
                ' database shows.
                id2 = ConexionDB.addAlumnos(Rut2, "Luis Paz", Niveles({1, 1}, {2, 1}), curso, cn, "t_i5_luis@correo.example", 42, False)
                ' The split name columns are set directly so that NombresDeAlumno and
                ' ApellidosDelAlumno have known values. NombresDeAlumno returns Nombres alone, and
                ' ApellidosDelAlumno returns ApellidoP and ApellidoM joined by a space.
                BaseDatos.Ejecutar(cn, "UPDATE Alumnos SET Nombres = 'Ana', ApellidoP = 'Soto', ApellidoM = 'Rojas' WHERE Rut = '" & Rut1 & "'")
                todos = ConexionDB.loadAlumnos(cn)
                todosV = ConexionDB.loadAlumnosV(cn)
                ' The course overload returns both students enrolled in course 5.
                delCurso = ConexionDB.loadAlumnos(cn, curso)
                ' Given a student id, loadCursos returns 12 rows. The student's course comes first
                ' and is active, followed by a row with IdCurso 0 and Activo false.
                porGrado = ConexionDB.loadCursos(cn, CInt(id))
                Assert.Equal("t_i5_ana@correo.example", ConexionDB.getMail(cn, CInt(id)))
                Assert.Equal(curso, ConexionDB.loadCursoAlumno(cn, CInt(id)))
                Assert.Equal(1, ConexionDB.loadGradoAlumno(cn, CInt(id)))
                Assert.Equal(Rut1, ConexionDB.GetRutAlumno(cn, CInt(id)))
                Assert.Equal("Ana", ConexionDB.NombresDeAlumno(CInt(id), cn))
                Assert.Equal("Soto Rojas", ConexionDB.ApellidosDelAlumno(CInt(id), cn))
                Assert.Equal(CStr(id), ConexionDB.ObtenerIdAlumno(cn, Rut1))
                ' The single grid row replaces the course links, leaving only rel 1 at level 3. It
                ' also resets NivelAlumno to level 1 for both subjects of grade 1. The new e-mail
                ' reaches both the school row and the master account.
                ConexionDB.updateAlumnos(42, "Ana María Soto", CInt(id), Niveles({1, 3}), curso, 1, "t_i5_ana2@correo.example", cn, True)
            End Sub)
        Assert.Empty(vistos)
        ' Ids are consecutive: the second insert takes the next IdAlumno.
        Assert.True(id > 0 AndAlso id2 = id + 1)
        Assert.Equal({"Ana Soto", "Luis Paz"}, todos.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nombre"))))
        Assert.Equal(2, todosV.Rows.Count)
        Assert.Equal(2, delCurso.Rows.Count)
        Assert.Equal(12, porGrado.Rows.Count)
        Assert.Equal({CLng(curso), 0L}, {CLng(porGrado.Rows(0)("IdCurso")), CLng(porGrado.Rows(1)("IdCurso"))})
        Assert.Equal({True, False}, {CBool(porGrado.Rows(0)("Activo")), CBool(porGrado.Rows(1)("Activo"))})
        ' master account: a 10-character generated password, linked to client 42, e-mail edited by updateAlumnos
        Dim cuenta = BaseDatos.Tabla(Master, "SELECT A.Correo, A.Pass, R.IdCliente FROM Alumnos A INNER JOIN RelAlumClien R ON A.IdAlumno = R.IdAlumno WHERE A.Rut = '" & Rut1 & "'").Rows.Cast(Of DataRow).Single()
        Assert.Equal("t_i5_ana2@correo.example", cuenta("Correo"))
        ' The password is generated, so only its shape is checked: exactly ten letters or digits.
        Assert.Matches("^[0-9A-Za-z]{10}$", CStr(cuenta("Pass")))
        Assert.Equal(0L, CLng(BaseDatos.Valor(Master, "SELECT COUNT(*) FROM Alumnos WHERE Rut = '" & Rut2 & "'")))
        ' the edit rebuilt the course links from the grid and the levels of the grade at level 1
        Assert.Equal("Ana María Soto|t_i5_ana2@correo.example", BaseDatos.Valor(cn, "SELECT CONCAT(Nombre, '|', Mail) FROM Alumnos WHERE IdAlumno = " & id))
        Assert.Equal("1:3", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', IdNivel)) FROM RelAlumCur WHERE IdAlumno = " & id))
        Assert.Equal("1:1,2:1", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', Niv) ORDER BY IdRel) FROM NivelAlumno WHERE IdAlumno = " & id))
        ' The second student's links keep the levels from its own grid, so the edit changed only
        ' the edited student.
        Assert.Equal("1:1,2:1", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', IdNivel) ORDER BY IdRel) FROM RelAlumCur WHERE IdAlumno = " & id2))
        ' Deleting by id shows no message and removes one student. The connection-only overload
        ' then deletes the rest.
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.delAlumnos(CInt(id), cn)))
        Assert.Equal(1L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Alumnos")))
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.delAlumnos(cn)))
        Assert.Equal(0L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Alumnos")))
        ' Reset again so the accounts made here do not carry into other tests.
        LimpiarMaster()
    End Sub

    ''' <summary>One master account per e-mail: a second school links the same one, another rut with that e-mail gets -2.</summary>
    <Fact>
    Public Sub CuentaWebSeCompartePorCorreoYNoSeDaAOtroRut()
        LimpiarMaster()
        ' Two school databases write to the same master database.
        Dim cn = Escuela("t_i18_web1"), cn2 = Escuela("t_i18_web2")
        Dim ids As New List(Of Long)
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Creates the master account for this rut and e-mail and links it to client 42.
                ids.Add(ConexionDB.addAlumnos(Rut1, "Ana Soto", Niveles({1, 1}), Curso, cn, "t_i18@correo.example", 42, True))
                ' The same rut and e-mail from the second school make no new account, only a link
                ' to client 43. This gives one account and the client list 42,43.
                ids.Add(ConexionDB.addAlumnos(Rut1, "Ana Soto", Niveles({1, 1}), Curso, cn2, "t_i18@correo.example", 43, True))
                ' Another rut with the same e-mail returns -2 and adds neither an account nor a
                ' link.
                ids.Add(ConexionDB.addAlumnos(Rut2, "Luis Paz", Niveles({1, 1}), Curso, cn, "t_i18@correo.example", 42, True))
            End Sub))
        Assert.Equal(-2L, ids(2))
        Assert.Equal("1|42,43", BaseDatos.Valor(Master, "SELECT CONCAT((SELECT COUNT(*) FROM Alumnos), '|', (SELECT GROUP_CONCAT(IdCliente ORDER BY IdCliente) FROM RelAlumClien))"))
        LimpiarMaster()
    End Sub

    <Fact>
    Public Sub AlumnoConRutInvalidoORepetido()
        Dim cn = Escuela("t_i5_rutmalo")
        Dim malo, primero, repetido As Long
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Differs from Rut1 only in its final character. It is rejected with -1, and no
                ' message box appears.
                malo = ConexionDB.addAlumnos("555000015", "Ana", Niveles({1, 1}), curso, cn, "", 0, False)
                primero = ConexionDB.addAlumnos(Rut1, "Ana", Niveles({1, 1}), curso, cn, "", 0, False)
                ' Adding an existing rut returns the existing IdAlumno and keeps the stored name,
                ' so only the first name is found afterwards.
                repetido = ConexionDB.addAlumnos(Rut1, "Otra", Niveles({1, 1}), curso, cn, "", 0, False)
            End Sub))
        Assert.Equal(-1L, malo)
        Assert.True(primero > 0)
        Assert.Equal(primero, repetido)
        Assert.Equal("Ana", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(Nombre) FROM Alumnos"))
    End Sub

    <Fact>
    Public Sub HojaLeidaEncuentraAlAlumnoAunSinEl1Inicial()
        Dim cn = Escuela("t_i5_hoja")
        ' Student 9 is linked to course 5 through rels 1 and 2.
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (9, '123456785', 'Eva Lara');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (9, 5, 1), (9, 5, 2)")
        ' Asig 2 is one of the student's links, while Asig 3 belongs to grade 2 and is not. That
        ' is why verificaGrado returns true for one and false for the other.
        Dim curr = New Estructuras.Prueba With {.Tipo = "Curr", .Asig = 2}
        Dim otra = New Estructuras.Prueba With {.Tipo = "Curr", .Asig = 3}
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' A rut given without its leading 1 still matches the stored rut in getAlumno and
                ' getRut.
                Assert.Equal("Eva Lara", ConexionDB.getAlumno(cn, "23456785"))
                Assert.Equal("123456785", ConexionDB.getRut(cn, "23456785"))
                ' getIdAlumno needs the exact rut; the shortened form gives 0.
                Assert.Equal(9, ConexionDB.getIdAlumno(cn, "123456785"))
                Assert.Equal(0, ConexionDB.getIdAlumno(cn, "23456785"))
                Assert.True(ConexionDB.verificaGrado(cn, "23456785", curr))
                Assert.False(ConexionDB.verificaGrado(cn, "123456785", otra))
                ' An unknown rut returns an empty name and shows no message.
                Assert.Equal("", ConexionDB.getAlumno(cn, "99999999"))
            End Sub))
    End Sub

    <Fact>
    Public Sub SimulacionDaUnaHojaEnBlancoPorAlumnoConNivelEntre0y1()
        Dim cn = Escuela("t_i5_simula")
        ' Student C is linked through two rels; only rel 1 is queried below.
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'A'), (2, '2', 'B'), (3, '3', 'C');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 5, 1), (2, 5, 1), (3, 5, 1), (3, 5, 2)")
        Dim dt As DataTable
        ' One blank row is returned per student linked to rel 1, and C appears once despite its
        ' second link.
        Assert.Empty(Dialogos.Cerrar(Sub() dt = ConexionDB.loadAlumnos(cn, 1, "Curr")))
        Assert.Equal({"A", "B", "C"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nombre"))))
        ' Each row starts with Forma 0 and an empty answer. Niv lies above 0 and at most 1, with a
        ' small tolerance for float rounding.
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.True(CInt(r("Forma")) = 0 AndAlso CStr(r("Respuesta")) = "" AndAlso CSng(r("Niv")) > 0 AndAlso CSng(r("Niv")) <= 1.0001))
        Assert.Equal(1.0F, dt.Rows.Cast(Of DataRow).Max(Function(r) CSng(r("Niv"))), 3)
        ' a subject with no students gives an empty sheet
        Assert.Empty(Dialogos.Cerrar(Sub() dt = ConexionDB.loadAlumnos(cn, 9, "Curr")))
        Assert.Equal(0, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub NivelesDeLogroSeReclasificanYSeLeen()
        Dim cn = Escuela("t_i5_niveles")
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'A'), (2, '2', 'B'), (3, '3', 'C');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 5, 1), (2, 5, 1), (3, 5, 1);
            INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (1, 1, 1, '2024-03-01', 3.5), (2, 1, 1, '2024-03-01', 5),
                (3, 1, 1, '2024-03-01', 6.5), (3, 1, 1, '2024-05-01', 3.9);
            INSERT INTO PruebasCurr(IdPrueba, Nombre, IdRel) VALUES (1, 'P1', 1), (2, 'P2', 1);
            INSERT INTO ResultadosCurr(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES
                (1, 1, 1, '', 0, 0, 0, 4.0, '2024-04-10'), (2, 1, 1, '', 0, 0, 0, 6.0, '2024-06-10')")
        Dim clas As DataTable, desde As Date
        ' Seven columns because updateClasRec reads cells 5 and 6. This row gives student 2
        ' IdNivel 4, as RelAlumCur shows afterwards.
        Dim grilla As New DataGridView With {.AllowUserToAddRows = False, .ColumnCount = 7}
        grilla.Rows.Add("", "", "", "", "", 2, 4)
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Stored Niv is 1 in every row, so the levels loadClasNiv returns come from the
                ' averages measured against the cut-offs 4 and 5.5. An average of 3.5 gives level
                ' 1, 5 gives level 2, and 6.5 gives level 3.
                ConexionDB.updateClas(cn, 4D, 5.5D)
                clas = ConexionDB.loadClasNiv(cn, 1, curso, #2024-04-01#)
                ' fechaMin returns the earliest NivelAlumno date, the one shared by the first
                ' three fixture rows.
                desde = ConexionDB.fechaMin(cn)
                ' Uses cut-offs 4.5 and 5.5 for rel 1 of type Curr from the given date on. Student
                ' 1's earlier row predates that date and is left as it was.
                ConexionDB.updateClasCorr(cn, 4.5D, 5.5D, 1, 1, "Curr", #2024-04-01#)
                ConexionDB.updateClasRec(cn, grilla, 1)
            End Sub))
        ' latest level on or before the date: C keeps the March row
        Assert.Equal({"A:1", "B:2", "C:3"}, clas.Rows.Cast(Of DataRow).Select(Function(r) r("Nombre") & ":" & r("Niv")))
        Assert.Equal(#2024-03-01#, desde)
        ' from April on: average of marks up to each date (4 -> level 1; then 4 and 6 -> 5.0 level 2)
        Assert.Equal("2024-03-01:3.50:1,2024-04-10:4.00:1,2024-06-10:5.00:2",
                     BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(Fecha, ':', Prom, ':', Niv) ORDER BY Fecha) FROM NivelAlumno WHERE IdAlumno = 1"))
        ' Only student 2 changed, taking level 4 from the grid row; students 1 and 3 keep 1.
        Assert.Equal("1:1,2:4,3:1", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdAlumno, ':', IdNivel) ORDER BY IdAlumno) FROM RelAlumCur"))
    End Sub

    <Fact>
    Public Sub NivelSIMCECuentaSoloLasAsignaturasDelEnsayoCorregido()
        Dim cn = Escuela("t_i5_nivsimce")
        ' ensayo 1 covers one subject of grade 1; ensayo 2 covers both
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'A');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 5, 1), (1, 5, 2);
            INSERT INTO EnsayosSIMCE(IdEnsayo, Nombre) VALUES (1, 'E1'), (2, 'E2');
            INSERT INTO DistEnsayosSIMCE(IdEnsayo, IdRel) VALUES (1, 2), (2, 1), (2, 2);
            INSERT INTO PruebasSIMCE(IdPrueba, Nombre, IdEnsayo) VALUES (1, 'S1', 1), (2, 'S2', 2);
            INSERT INTO ResultadosSIMCE(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES (1, 1, 1, '', 0, 0, 0, 6.0, '2024-04-10')")
        ' The only result comes from ensayo 1, which covers rel 2 alone, so exactly one
        ' NivelAlumno row is written, for rel 2. Its mark of 6.0 is above the 5.5 cut-off, which
        ' gives level 3. Ensayo 2 has no results and adds nothing.
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.updateClasCorr(cn, 4D, 5.5D, 1, 1, "SIMCE", #2024-01-01#)))
        Assert.Equal("2:2024-04-10:6.00:3", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', Fecha, ':', Prom, ':', Niv)) FROM NivelAlumno"))
    End Sub
End Class
