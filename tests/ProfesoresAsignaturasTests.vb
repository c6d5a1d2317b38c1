''' <summary>Teachers (school and master database), subjects, their types, grade and subject pick lists.</summary>
Public Class ProfesoresAsignaturasTests
    ''' <summary>
    ''' The master database on the same server as the test databases.
    ''' </summary>
    Private Const Master As String = BaseDatos.Sys & "Database=main_db;"
    Private Const RutP As String = "555000030", RutQ As String = "555000049"

    Private Shared Sub LimpiarMaster()
        BaseDatos.Nueva("main_db", "master.sql")
    End Sub

    <Fact>
    Public Sub ProfesoresSeCreanConCuentaWebSeEditanYSeBorran()
        ' Teachers with a web account are also written to main_db, so it is reset first.
        LimpiarMaster()
        Dim cn = BaseDatos.Nueva("t_i5_profes")
        Dim idQ, idWeb, idMaster As Integer, lista, nombres As DataTable
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' With the account flag set, the teacher is added to main_db with the email, a
                ' generated password and a link to client 42.
                idWeb = ConexionDB.addProfesores(RutP, "Rosa Díaz", cn, 42, "t_i5_rosa@docentes.example", True)
                idMaster = CInt(BaseDatos.Valor(Master, "SELECT IdProfesor FROM Profesores WHERE Rut = '" & RutP & "'"))
                ' Without an account the teacher exists only in the school database, which gives
                ' it id 2.
                idQ = ConexionDB.addProfesores(RutQ, "Juan Paz", cn, 42, "", False)
                Dim idP = CInt(BaseDatos.Valor(cn, "SELECT IdProfesor FROM Profesores WHERE Rut = '" & RutP & "'"))
                ' Passing the master connection and True also updates the email stored in main_db.
                ConexionDB.updateProfesores("Rosa Díaz Vera", idP, cn, "t_i5_rosa2@docentes.example", Master, True)
                lista = ConexionDB.loadProfesores(cn)
                nombres = ConexionDB.loadProf(cn)
                ' Removes one teacher by id, leaving the other.
                ConexionDB.delProfesores(idP, cn)
                Assert.Equal(1L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Profesores")))
                ' The overload without an id empties the table.
                ConexionDB.delProfesores(cn)
            End Sub))
        Assert.Equal(2, idQ)
        ' a teacher registered with a web account gets the master id back, not the failure value 0
        Assert.Equal(idMaster, idWeb)
        ' loadProfesores orders by name, so Juan precedes Rosa and the RUTs follow that order.
        Assert.Equal({"Juan Paz", "Rosa Díaz Vera"}, lista.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nombre"))))
        Assert.Equal({RutQ, RutP}, lista.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Rut"))))
        Assert.Equal(2, nombres.Rows.Count)
        Dim cuenta = BaseDatos.Tabla(Master, "SELECT P.Correo, P.Pass, R.IdCliente FROM Profesores P INNER JOIN RelProfClien R ON P.IdProfesor = R.IdProfesor WHERE P.Rut = '" & RutP & "'").Rows.Cast(Of DataRow).Single()
        Assert.Equal("t_i5_rosa2@docentes.example", cuenta("Correo"))
        ' The generated password is ten letters or digits.
        Assert.Matches("^[0-9A-Za-z]{10}$", CStr(cuenta("Pass")))
        Assert.Equal(42L, CLng(cuenta("IdCliente")))
        Assert.Equal(0L, CLng(BaseDatos.Valor(Master, "SELECT COUNT(*) FROM Profesores WHERE Rut = '" & RutQ & "'")))
        Assert.Equal(0L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM Profesores")))
        ' The master rows this test added are removed so later tests start clean.
        LimpiarMaster()
    End Sub

    <Fact>
    Public Sub ProfesorDeDosColegiosSeRegistraEnCadaUno()
        Dim cn1 = BaseDatos.Nueva("t_i5_profes1"), cn2 = BaseDatos.Nueva("t_i5_profes2")
        ' Seeding id 7 in the second school makes its next teacher id 8.
        BaseDatos.Ejecutar(cn2, "INSERT INTO Profesores(IdProfesor, Rut, Nombre) VALUES (7, '1', 'Otro')")
        Dim enSegundo, otraVez, malo As Integer
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ConexionDB.addProfesores(RutP, "Rosa", cn1, 42, "", False)
                enSegundo = ConexionDB.addProfesores(RutP, "Rosa", cn2, 43, "", False)
                ' Adding the same RUT again returns the existing id 8 and inserts no second row.
                otraVez = ConexionDB.addProfesores(RutP, "Rosa", cn2, 43, "", False)
                ' This RUT differs from RutP only in its last digit; the call returns -1 and adds
                ' no row.
                malo = ConexionDB.addProfesores("555000031", "Nadie", cn2, 43, "", False)
            End Sub))
        Assert.Equal(8, enSegundo)
        Assert.Equal(8, otraVez)
        Assert.Equal(-1, malo)
        Assert.Equal("Otro,Rosa", BaseDatos.Valor(cn2, "SELECT GROUP_CONCAT(Nombre ORDER BY IdProfesor) FROM Profesores"))
    End Sub

    ''' <summary>A ListBox of grade rows as the subject form fills it (column 1 = IdGrado).</summary>
    Private Shared Function ListaGrados(cn As String, ParamArray grados As Integer()) As ListBox
        ' The items are DataRowView rows, which the subject methods read for their grade ids.
        Dim lb As New ListBox
        For Each v As DataRowView In ConexionDB.loadGrados(cn, 0).Tables(0).DefaultView
            If grados.Contains(CInt(v(1))) Then lb.Items.Add(v)
        Next
        Return lb
    End Function

    <Fact>
    Public Sub AsignaturasSeCreanConSusGradosYTiposYSeEditan()
        Dim cn = BaseDatos.Nueva("t_i5_asigs")
        ' Leaves only subject 6 at grade 1 as link 1, with one student enrolled in a grade-1
        ' course through that link.
        BaseDatos.Ejecutar(cn, "TRUNCATE TABLE Asignaturas; INSERT INTO Asignaturas(IdAsignatura, Nombre) VALUES (6, 'Lenguaje');
            INSERT INTO RelAsigGrad(IdRel, IdAsignatura, IdGrado) VALUES (1, 6, 1);
            INSERT INTO Cursos(IdCurso, Nombre, IdGrado) VALUES (5, '1A', 1);
            INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'A');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel) VALUES (1, 5, 1)")
        Dim lista, lista2, listaV, tipos As DataTable, tipo As Integer
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' The new subject takes id 7, next after 6, with links 2 at grade 1 and 3 at grade
                ' 2.
                ConexionDB.addAsignaturas("Química", ListaGrados(cn, 1, 2), cn, 3)
                ' Read before the update, so the list still shows the first name and type.
                lista = ConexionDB.loadAsignaturas(cn)
                ConexionDB.updateAsignaturas("Química General", 7, ListaGrados(cn, 1, 2), cn, 1)
                tipo = ConexionDB.TipoAsignatura(cn, 7)
                tipos = ConexionDB.loadTipoAsig(cn)
                ' After this call loadAsignaturas2 returns no rows and loadAsignaturasV shows both
                ' subjects inactive.
                ConexionDB.updateTipoAsignaturas(1, False, cn)
                lista2 = ConexionDB.loadAsignaturas2(cn)
                listaV = ConexionDB.loadAsignaturasV(cn)
            End Sub))
        Assert.Equal({"Lenguaje|Primero Básico|General", "Química|Primero Básico|Universitaria", "Química|Segundo Básico|Universitaria"},
                     lista.Rows.Cast(Of DataRow).Select(Function(r) r("Nombre") & "|" & r("Grado") & "|" & r("Tipo")))
        ' links to the default axis and skill, and the grade-1 student enrolled at level 1 in the new subject
        Assert.Equal("2:1,3:2", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', IdGrado) ORDER BY IdRel) FROM RelAsigGrad WHERE IdAsignatura = 7"))
        Assert.Equal("1:2,1:3", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdEje, ':', IdRel) ORDER BY IdRel) FROM EjesEnRel"))
        Assert.Equal("1:2,1:3", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdHabilidad, ':', IdRel) ORDER BY IdRel) FROM HabsEnRel"))
        ' Only the grade-1 link gets a level for the student enrolled at grade 1; the grade-2 link
        ' 3 gets none.
        Assert.Equal("2:1", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(CONCAT(IdRel, ':', Niv)) FROM NivelAlumno WHERE IdAlumno = 1"))
        Assert.Equal("1,2", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(IdRel ORDER BY IdRel) FROM RelAlumCur WHERE IdAlumno = 1"))
        Assert.Equal(1, tipo)
        Assert.Equal({"General", "Universitaria"}, tipos.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nombre"))))
        Assert.Equal(0, lista2.Rows.Count)
        Assert.Equal({"Lenguaje:False", "Química General:False"}, listaV.Rows.Cast(Of DataRow).Select(Function(r) r("Nombre") & ":" & CBool(r("Activo"))).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub ListasDeGradosYAsignaturas()
        Dim cn = BaseDatos.Nueva("t_i5_listas")
        ' Adds grade 13; subjects 6 to 8 with 8 inactive; links 1 to 3 at grade 4 and links 4 and
        ' 5 of subject 7 at grades 9 and 10; a SIMCE trial on link 2; one student on links 1 and 2
        ' at levels 3 and 2.
        BaseDatos.Ejecutar(cn, "INSERT INTO Grados(IdGrado, Nombre) VALUES (13, 'Magíster');
            REPLACE INTO Asignaturas(IdAsignatura, Nombre, Activo) VALUES (6, 'Lenguaje', 1), (7, 'Matemática', 1), (8, 'Música', 0);
            INSERT INTO RelAsigGrad(IdRel, IdAsignatura, IdGrado) VALUES (1, 6, 4), (2, 7, 4), (3, 8, 4), (4, 7, 9), (5, 7, 10);
            INSERT INTO EnsayosSIMCE(IdEnsayo, Nombre) VALUES (1, 'E1');
            INSERT INTO DistEnsayosSIMCE(IdEnsayo, IdRel) VALUES (1, 2);
            INSERT INTO Cursos(IdCurso, Nombre, IdGrado) VALUES (5, '4A', 4);
            INSERT INTO Alumnos(IdAlumno, Rut, Nombre) VALUES (1, '1', 'A');
            INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (1, 5, 1, 3), (1, 5, 2, 2)")
        Dim l As New Dictionary(Of String, DataTable)
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                l("grad") = ConexionDB.loadGrad(cn)
                l("uni") = ConexionDB.loadGradosUniversitarios(cn)
                l("simce") = ConexionDB.loadGradSIMCE(cn)
                l("asigSIMCE") = ConexionDB.loadAsig(cn, 4, "SIMCE")
                l("asigMedia") = ConexionDB.loadAsig(cn, 4, "PSU")
                l("asig") = ConexionDB.loadAsig(cn, 4)
                l("niv0") = ConexionDB.loadAsigNiv(cn, 4, 0)
                l("niv") = ConexionDB.loadAsigNiv(cn, 4, 1)
                l("nivNuevo") = ConexionDB.loadAsigNiv(cn, 4, 2)
            End Sub))
        ' Each row's columns joined with "|", so a row reads as "name|id" or "name|link|id".
        Dim fila = Function(k As String) l(k).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        ' A fresh database holds 12 grades, so the added grade makes 13.
        Assert.Equal(13, l("grad").Rows.Count)
        Assert.Equal({"Magíster|13"}, fila("uni"))
        ' Grade 4 is the only grade with a link in a SIMCE trial.
        Assert.Equal({"Cuarto Básico|4"}, fila("simce"))
        ' The SIMCE list includes the inactive subject 8 and returns link ids.
        Assert.Equal({"Lenguaje|1", "Matemática|2", "Música|3"}, fila("asigSIMCE"))
        Assert.Equal({"Matemática|7"}, fila("asigMedia"))
        ' The default list leaves out the inactive subject and adds the subject id after the link.
        Assert.Equal({"Lenguaje|1|6", "Matemática|2|7"}, fila("asig"))
        ' Modes 0 and 2 give level 1 to every subject, while mode 1 returns the levels the student
        ' is enrolled at, 3 and 2.
        Assert.Equal({"Lenguaje|1|1", "Matemática|2|1"}, fila("niv0"))
        Assert.Equal({"Lenguaje|1|3", "Matemática|2|2"}, fila("niv"))
        Assert.Equal({"Lenguaje|1|1", "Matemática|2|1"}, fila("nivNuevo"))
    End Sub

    <Fact>
    Public Sub CatalogoMineducSeReconoceSoloConNombresExactos()
        Dim cn = BaseDatos.Nueva("t_i5_catalogo")
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' The catalogue of the shipped dump passes both checks; one name off fails each.
                Assert.True(ConexionDB.isDBAsigOK(cn))
                Assert.True(ConexionDB.isDBGradosOK(cn))
                ' One grade and one subject are renamed to near spellings, enough for each check
                ' to fail.
                BaseDatos.Ejecutar(cn, "UPDATE Grados SET Nombre = '1° Básico' WHERE IdGrado = 1; UPDATE Asignaturas SET Nombre = 'Matematica' WHERE IdAsignatura = 7")
                Assert.False(ConexionDB.isDBGradosOK(cn))
                Assert.False(ConexionDB.isDBAsigOK(cn))
            End Sub))
    End Sub

    <Fact>
    Public Sub ConsultaFallidaNoDejaLaConexionAbierta()
        Dim cn = BaseDatos.Nueva("t_i5_conexion")
        ' Dropping ComentariosCurr makes the comment step of deleteCorrecciones fail while
        ' ResultadosCurr still holds two results for test 1.
        BaseDatos.Ejecutar(cn, "DROP TABLE ComentariosCurr;
            INSERT INTO ResultadosCurr(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, Nota, Fecha) VALUES (1, 1, 1, '', 0, 0, 0, 4, NOW()), (1, 2, 1, '', 0, 0, 0, 4, NOW())")
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        dgv.Columns.Add("IdAlumno", "IdAlumno")
        dgv.Rows.Add(New Object() {1})
        dgv.Rows.Add(New Object() {2})
        ' Both student rows are selected, so the delete covers both.
        dgv.SelectAll()
        Dim data As New DataTable
        data.Columns.Add("IdAlumno", GetType(Integer))
        data.Rows.Add(1)
        data.Rows.Add(2)
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ' An unknown id returns an empty string, and the loadGrad call after each lookup
                ' proves the connection still serves queries.
                Assert.Equal("", ConexionDB.nombre_asignatura(99, cn))
                Assert.Equal(12, ConexionDB.loadGrad(cn).Rows.Count)
                Assert.Equal("", ConexionDB.Medicion_PME(99, cn))
                Assert.Equal(12, ConexionDB.loadGrad(cn).Rows.Count)
                Assert.Equal("", ConexionDB.id_asig(99, cn))
                Assert.Equal(12, ConexionDB.loadGrad(cn).Rows.Count)
                ' The "Curr" suffix matches the seeded ResultadosCurr and the dropped
                ' ComentariosCurr.
                ConexionDB.deleteCorrecciones(cn, data, dgv.SelectedRows, 1, "Curr")
                Assert.Equal(12, ConexionDB.loadGrad(cn).Rows.Count)
            End Sub)
        ' one message per failing call, one per student (Comentarios is missing), and both results deleted
        Assert.Equal(5, vistos.Count)
        Assert.Equal(0L, CLng(BaseDatos.Valor(cn, "SELECT COUNT(*) FROM ResultadosCurr")))
        ' The deleted students are also removed from the DataTable passed in.
        Assert.Equal(0, data.Rows.Count)
    End Sub
End Class
