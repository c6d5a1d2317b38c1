Imports System.IO

''' <summary>
''' Runs the ConexionDB upgrade routines on a fresh database that is first stripped back to an older
''' layout. It then checks the tables they create, the rows they seed, the columns they restore and
''' the statement files they copy. A second test runs updateDB2 twice on the current schema,
''' expecting one reported error and seed data written once. Dialogos.Cerrar gathers the messages
''' shown, so the expected count and wording of each message are part of what is tested.
''' </summary>
Public Class ActualizacionesTests

    ''' <summary>
    ''' Reads one scalar and converts it, for the count queries below.
    ''' </summary>
    Private Shared Function N(rutacn As String, sql As String) As Integer
        Return CInt(BaseDatos.Valor(rutacn, sql))
    End Function

    ''' <summary>An older school database: the upgrade tables and columns are taken out first.</summary>
    <Fact>
    Public Sub ActualizaUnaBaseAntigua()
        Dim rutacn = BaseDatos.Nueva("t_i15_upd")
        Dim tablas = "PruebasBase,ResultadosBase,EjesHabsUniversitario,EjesUniversitario,AreasUniversitario,HabilidadesUniversitario,OAHUniversitario,PruebasUniversitario,RespuestasUniversitario," &
            "AnnoPTU,AreasPTU,DetalleAlumnoPTU,DistEjesPTU,EjesPTU,EnsayosPTU,OAHPTU,HabilidadesPTU,PruebasPTU,RespuestasPTU,ResultadosPTU,DistEnsayosPTU,EjesHabsPTU"
        ' Drops the 22 listed tables, subject type 3, the Activo and name columns. It then adds
        ' the marker subject, a new grade, three subject-grade relations (1, 2 and 3), and hours
        ' only for relation 1. The asserts check each of these is restored.
        BaseDatos.Ejecutar(rutacn, "DROP TABLE " & tablas & "; DELETE FROM TipoAsignatura WHERE IdTipo = 3;" &
            "ALTER TABLE Alumnos DROP COLUMN ApellidoP, DROP COLUMN ApellidoM, DROP COLUMN Nombres, DROP COLUMN Mail, DROP COLUMN Activo;" &
            "ALTER TABLE PruebasCurr DROP COLUMN Activo; ALTER TABLE PruebasLibre DROP COLUMN Activo; ALTER TABLE PruebasSIMCE DROP COLUMN Activo; ALTER TABLE PruebasPSU DROP COLUMN Activo;" &
            "ALTER TABLE Cursos DROP COLUMN Activo; ALTER TABLE Asignaturas DROP COLUMN Activo;" &
            "INSERT INTO Asignaturas(Nombre) VALUES ('Decisión vocacional y proyecto de vida'); INSERT INTO Grados(Nombre) VALUES ('1° Enseñanza Superior');" &
            "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (1, 1), (1, 2), (13, 11); INSERT INTO PLAN_CantidadHorasSemanales(IdRel, Horas) VALUES (1, 3);")
        ' The trailing slash is needed because file paths below are built by plain concatenation.
        ' The folder is recreated empty so copies left by an earlier run cannot satisfy the
        ' checks.
        Dim rtf = Path.Combine(Path.GetTempPath(), "t_i15_upd") & "/"
        If Directory.Exists(rtf) Then Directory.Delete(rtf, True)
        Directory.CreateDirectory(rtf)
        ' A statement file without a type suffix. updateDB must copy it to the Curr, SIMCE, PSU
        ' and Mini names and remove the original.
        File.WriteAllText(rtf & "7_EnunciadoPrueba.rtf", "{\rtf1 siete}")

        ' All steps run inside one Cerrar, so the message list covers the whole sequence.
        ' actualizaEjesPME must come before AgregarEjesPME, whose result is then checked against
        ' axes that already exist.
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ConexionDB.checkPruebas(rutacn)
                ' updateDB33333 finds its marker subject and leaves the workbook imports alone.
                ConexionDB.updateDB2(rutacn)
                ConexionDB.updateDB31(rutacn)
                ConexionDB.actualizaEjesPME(rutacn)
                Assert.True(ConexionDB.AgregarEjesPME(rutacn))
                ConexionDB.updateDB(rtf, rutacn)
                ' The built-in questionnaires' helpers, on the connection updateDB left.
                ConexionDB.INSRespuestasTest(3, 99, 0, 1, 2, 3, 4)
                ConexionDB.INSEjesHabsTest(3, 99, 5, 6, 7)
            End Sub)

        ' updateDB2: tables, subject type and the four PTU essays with their axes, areas and skills.
        Assert.Equal(22, N(rutacn, "SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND FIND_IN_SET(TABLE_NAME, '" & tablas.ToLower() & "')"))
        ' Type 3 was deleted above and must be recreated under this name.
        Assert.Equal("Universitaria", BaseDatos.Valor(rutacn, "SELECT Nombre FROM TipoAsignatura WHERE IdTipo = 3"))
        Assert.Equal(4, N(rutacn, "SELECT COUNT(*) FROM EnsayosPTU"))
        ' Of the three relations, only relation 3 (subject 13, grade 11) is assigned to the
        ' CIENCIAS essay.
        Assert.Equal("3", BaseDatos.Valor(rutacn, "SELECT GROUP_CONCAT(D.IdRel) FROM DistEnsayosPTU D JOIN EnsayosPTU E ON E.IdEnsayo = D.IdEnsayo WHERE E.Nombre = 'CIENCIAS'"))
        Assert.Equal(12, N(rutacn, "SELECT COUNT(*) FROM EjesPTU"))
        Assert.Equal(15, N(rutacn, "SELECT COUNT(*) FROM HabilidadesPTU"))
        Assert.Equal(3, N(rutacn, "SELECT COUNT(*) FROM AreasPTU A JOIN EjesPTU E ON E.IdEjes = A.IdEjes WHERE E.Nombre = 'Química'"))
        ' updateDB31: only the relation without hours gets 1.
        Assert.Equal("1:3,2:1,3:1", BaseDatos.Valor(rutacn, "SELECT GROUP_CONCAT(IdRel, ':', Horas ORDER BY IdRel) FROM PLAN_CantidadHorasSemanales"))
        ' checkPruebas and updateDB2: the student and test columns are back.
        Assert.Equal(11, N(rutacn, "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND (COLUMN_NAME = 'Activo' AND TABLE_NAME IN ('alumnos','cursos','asignaturas','pruebascurr','pruebaslibre','pruebassimce','pruebaspsu') OR COLUMN_NAME IN ('Mail','ApellidoP','ApellidoM','Nombres') AND TABLE_NAME = 'alumnos')"))
        ' actualizaEjesPME, then AgregarEjesPME over it: axes once, links 57-64, areas and skills linked.
        Assert.Equal("1:57,58,59,60,61,62,63,64", BaseDatos.Valor(rutacn, "SELECT CONCAT(COUNT(DISTINCT E.IdEje), ':', GROUP_CONCAT(R.IdRel ORDER BY R.IdRel)) FROM Ejes E JOIN EjesEnRel R ON R.IdEje = E.IdEje WHERE E.Nombre = 'Número y Operaciones' AND E.PME = 1"))
        ' The area is linked to its axis exactly once, even though both PME routines ran.
        Assert.Equal(1, N(rutacn, "SELECT COUNT(*) FROM RelEjesAreas R JOIN Ejes E ON E.IdEje = R.IdEje JOIN Areas A ON A.IdArea = R.IdArea WHERE E.Nombre = 'Argumentación' AND A.Nombre = 'Evalúa y argumenta la respuesta'"))
        Assert.Equal("45,46,47,48,49,50,51,52", BaseDatos.Valor(rutacn, "SELECT GROUP_CONCAT(R.IdRel ORDER BY R.IdRel) FROM Habilidades H JOIN HabsEnRel R ON R.IdHabilidad = H.IdHabilidad WHERE H.Nombre = 'Reflexión sobre el texto' AND H.PME = 1"))
        ' Only one axis carries this exact name, so running both routines did not create a second
        ' one.
        Assert.Equal(1, N(rutacn, "SELECT COUNT(*) FROM Ejes WHERE Nombre = 'Lectura de Variedad deTextos'"))
        ' updateDB: the six grades still missing and the statement copies; its SQL Server part stops it at the PME reset.
        Assert.Equal(19, N(rutacn, "SELECT COUNT(*) FROM Grados"))
        Assert.Equal("7° Enseñanza Superior", BaseDatos.Valor(rutacn, "SELECT Nombre FROM Grados ORDER BY IdGrado DESC LIMIT 1"))
        Assert.False(File.Exists(rtf & "7_EnunciadoPrueba.rtf"))
        For Each tipo In {"Curr", "SIMCE", "PSU", "Mini"}
            Assert.Equal("{\rtf1 siete}", File.ReadAllText(rtf & "7_EnunciadoPrueba" & tipo & ".rtf"))
        Next
        ' The success message comes first, then the error that stopped updateDB. The error text
        ' begins with a doubled "Error:" prefix.
        Assert.Equal(2, vistos.Count)
        Assert.Equal("Listo: Actualización realizada con éxito", vistos(0))
        Assert.StartsWith("Error: Error: Incorrect integer value: 'FALSE'", vistos(1))
        ' The arguments map as 3 to Pregunta, 99 to IdPrueba and 0 to 4 to columns A to E.
        Assert.Equal("99:3:0,1,2,3,4", BaseDatos.Valor(rutacn, "SELECT CONCAT(IdPrueba, ':', Pregunta, ':', CONCAT_WS(',', A, B, C, D, E)) FROM RespuestasTest"))
        ' For the arguments 5, 6, 7, the stored IdEje is 5, IdSubeje is 7 and IdHabilidad is 6.
        Assert.Equal("5,7,6", BaseDatos.Valor(rutacn, "SELECT CONCAT_WS(',', IdEje, IdSubeje, IdHabilidad) FROM EjesHabsTest WHERE IdPrueba = 99"))
    End Sub

    <Fact>
    Public Sub UpdateDB2SobreBaseAlDiaAvisaYSiembraIgual()
        ' The shipped schema already has the PTU tables: only the PTU batch reports, the essays are still seeded once.
        Dim rutacn = BaseDatos.Nueva("t_i15_upd")
        ' The marker subject is inserted so that updateDB2 runs on a schema that is otherwise
        ' current.
        BaseDatos.Ejecutar(rutacn, "INSERT INTO Asignaturas(Nombre) VALUES ('Decisión vocacional y proyecto de vida')")
        Dim vistos = Dialogos.Cerrar(Sub() ConexionDB.updateDB2(rutacn))
        ' Exactly one message is expected, the table-exists error from the PTU batch.
        Assert.Equal(1, vistos.Count)
        Assert.Contains("already exists", vistos(0))
        Assert.Equal(4, N(rutacn, "SELECT COUNT(*) FROM EnsayosPTU"))
        ' A second run must not seed again: essays stay at 4 and axes at 12.
        Dialogos.Cerrar(Sub() ConexionDB.updateDB2(rutacn))
        Assert.Equal(4, N(rutacn, "SELECT COUNT(*) FROM EnsayosPTU"))
        Assert.Equal(12, N(rutacn, "SELECT COUNT(*) FROM EjesPTU"))
    End Sub
End Class
