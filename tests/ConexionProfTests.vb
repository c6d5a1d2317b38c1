Imports System.IO

''' <summary>
''' The teacher bundle: base is a school database (school.sql), baseprof a teacher database (prof.sql).
''' </summary>
Public Class ConexionProfTests

    ''' <summary>
    ''' Empties or creates a temp folder and returns it with a trailing slash, so callers build file
    ''' paths by plain concatenation such as carpeta &amp; id &amp; "_Pregunta.rtf".
    ''' </summary>
    Private Shared Function Carpeta(nombre As String) As String
        Dim ruta = Path.Combine(Path.GetTempPath(), nombre)
        If Directory.Exists(ruta) Then Directory.Delete(ruta, True)
        Directory.CreateDirectory(ruta)
        Return ruta & "/"
    End Function

    ''' <summary>Writes the statement and alternative files of a question, its text in each.</summary>
    Private Shared Sub Pregunta(carpeta As String, id As Integer)
        ' Writes six files per question: the statement and the alternatives A to E. Each file
        ' holds its own name stem, so question 2 writes 2_ALtE.rtf containing 2_ALtE, and a later
        ' read shows which source file was copied.
        For Each f In {"_Pregunta", "_ALtA", "_ALtB", "_ALtC", "_ALtD", "_ALtE"}
            File.WriteAllText(carpeta & id & f & ".rtf", id & f)
        Next
    End Sub

    ''' <summary>
    ''' Reads the single value a query returns as a string. The assertions pack whole tables into
    ''' one value with GROUP_CONCAT and CONCAT_WS.
    ''' </summary>
    Private Shared Function V(rutacn As String, sql As String) As String
        Return CStr(BaseDatos.Valor(rutacn, sql))
    End Function

    <Fact>
    Public Sub ExportaAlProfesorEImportaSusPreguntasGruposYPruebas()
        Dim base = BaseDatos.Nueva("t_i15_base")
        ' prof is built from prof.sql, while base uses the default script of BaseDatos.Nueva.
        Dim prof = BaseDatos.Nueva("t_i15_prof", "prof.sql")
        ' Seeds base. Subject 1 is related to grades 3 and 4 as IdRel 1 and 3, and central
        ' questions 1 and 2 sit in group 1. PreguntasProfesor rows for 9 and 2 under serie S1 mark
        ' question 2 as the teacher's, so the bundle leaves it out.
        BaseDatos.Ejecutar(base,
            "REPLACE INTO Asignaturas(IdAsignatura, Nombre) VALUES (1, 'Matemática');" &
            "INSERT INTO RelAsigGrad(IdRel, IdAsignatura, IdGrado) VALUES (1, 1, 3), (3, 1, 4);" &
            "INSERT INTO Ejes(IdEje, Nombre) VALUES (2, 'Números'); INSERT INTO EjesEnRel VALUES (2, 3);" &
            "INSERT INTO Subejes(IdSubeje, Nombre) VALUES (1, 'Enteros'); INSERT INTO RelEjesSubejes VALUES (2, 1);" &
            "INSERT INTO Habilidades(IdHabilidad, Nombre) VALUES (2, 'Resolver'); INSERT INTO HabsEnRel VALUES (2, 3);" &
            "INSERT INTO Profesores(IdProfesor, Nombre, Rut, Pass, Admin) VALUES (1, 'Ana', '11111111-1', 'x', 1);" &
            "INSERT INTO EnsayosPSU VALUES (1, 'PSU Mat', 80); INSERT INTO AnnoPSU VALUES (1, 2020, 40, 600, 0); INSERT INTO DistEnsayosPSU VALUES (1, 3);" &
            "INSERT INTO EnsayosSIMCE VALUES (1, 'SIMCE Mat', 250, 300);" &
            "INSERT INTO PruebasPSUBase(IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, Anno) VALUES (1, 'Ensayo PSU', 1, 1, '2024-03-01', 2024);" &
            "INSERT INTO PruebasSIMCEBase(IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, PregC) VALUES (1, 'Ensayo SIMCE', 1, 1, '2024-03-01', 30);" &
            "INSERT INTO PreguntasBase(IdPregunta, Nombre, IdRel, IdProfesor, Corr) VALUES (1, 'Suma', 3, 1, 'A'), (2, 'Resta', 3, 1, 'B');" &
            "INSERT INTO PreguntasProfesor(IdColegio, IdProfesor, Serie) VALUES (9, 1, 'S1'), (2, 1, 'S1');" &
            "INSERT INTO Grupos(IdGrupo, Nombre) VALUES (1, 'Operaciones'); INSERT INTO PreguntaEnGrupo VALUES (1, 1), (1, 2);" &
            "INSERT INTO PruebasCurrBase(IdPruebaBase, Nombre, IdRel, IdProfesor, Fecha, PregC) VALUES (1, 'Prueba central', 3, 1, '2024-03-01', 1);" &
            "INSERT INTO FormasPruebaCurr VALUES (1, 1, 1, 1, 0, 0, 0, 0); INSERT INTO DistribucionPruebaCurr VALUES (1, 1, 1);")
        ' Central files for question 1, the group 1 statement and the test 1 statement. The export
        ' copies them into destino/Data, and the import later writes the teacher's files here
        ' under new ids.
        Dim rtf = Carpeta("t_i15_rtf")
        Pregunta(rtf, 1)
        File.WriteAllText(rtf & "1_EnunciadoGrupoPreguntas.rtf", "grupo 1")
        File.WriteAllText(rtf & "1_EnunciadoPrueba.rtf", "prueba 1")
        Dim destino = Carpeta("t_i15_destino")
        Directory.CreateDirectory(destino & "Data")
        ' colec collects the bundle text. Each exporta call that receives it appends its sections,
        ' and the assertions later split them on #.
        Dim colec = ""

        ' The teacher's own items, as his copy of the program leaves them.
        Dim datos = Carpeta("t_i15_datos")
        Pregunta(datos, 1) : Pregunta(datos, 2)
        File.WriteAllText(datos & "1_EnunciadoGrupoPreguntas.rtf", "grupo profe")
        File.WriteAllText(datos & "1_EnunciadoPrueba.rtf", "prueba profe")

        Dim vistos = Dialogos.Cerrar(
            Sub()
                ' The catalogue goes from base into prof table by table: grades, subject
                ' relations, axes, sub-axes and skills with their links, then teachers, PSU and
                ' SIMCE tests, years, the PSU distribution and the PSU and SIMCE base tests.
                ConexionProf.exportaGrados(base, prof)
                ConexionProf.exportaRelAsigGrad(base, prof)
                ConexionProf.exportaEjes(base, prof)
                ConexionProf.exportaEjesEnRel(base, prof)
                ConexionProf.exportaSubejes(base, prof)
                ConexionProf.exportaRelEjesSubejes(base, prof)
                ConexionProf.exportaHabs(base, prof)
                ConexionProf.exportaHabsEnRel(base, prof)
                ConexionProf.exportaProf(base, prof)
                ConexionProf.exportaEnsPSU(base, prof)
                ConexionProf.exportaEnsSIMCE(base, prof)
                ConexionProf.exportaAño(base, prof)
                ConexionProf.exportaDist(base, prof, "PSU")
                ConexionProf.exportaPSUBase(base, prof)
                ConexionProf.exportaSIMCEBase(base, prof)

                ' Writes subjects, questions, groups and central tests into colec as text sections
                ' and copies their files to destino/Data. Serie S1 names the teacher whose own
                ' items stay out.
                ConexionProf.exportaTabla(base, colec, "Asignaturas")
                ConexionProf.exportaPregBase(base, New DataTable("PreguntasBase"), rtf, destino, colec, "S1")
                ConexionProf.exportaGrupos(base, New DataTable("Grupos"), rtf, destino, colec, "S1")
                Dim ds As New DataSet
                ' The DataSet carries a PruebasCurrColegio table, matching the Curr kind passed
                ' below.
                ds.Tables.Add("PruebasCurrColegio")
                ConexionProf.exportaPruebasBase(base, ds, rtf, destino, colec, "Curr", "S1")

                ' The teacher's own work is added after the export, so the bundle sections carry
                ' none of it. It holds questions 1 and 2, group 1 with both, and test 1, whose
                ' form rows mark C for question 1 and D for question 2.
                BaseDatos.Ejecutar(prof, "INSERT INTO Serie VALUES ('S1');" &
                    "INSERT INTO PreguntasBase(IdPregunta, Nombre, IdRel, IdProfesor, Corr) VALUES (1, 'Mult', 3, 1, 'C'), (2, 'Div', 3, 1, 'D');" &
                    "INSERT INTO Grupos(IdGrupo, Nombre) VALUES (1, 'Mis preguntas'); INSERT INTO PreguntaEnGrupo VALUES (1, 1), (1, 2);" &
                    "INSERT INTO PruebasCurrBase(IdPruebaBase, Nombre, IdRel, IdProfesor, Fecha, PregC) VALUES (1, 'Prueba profe', 3, 1, '2024-04-01', 2);" &
                    "INSERT INTO FormasPruebaCurr VALUES (1, 1, 1, 0, 0, 1, 0, 0), (1, 1, 2, 0, 0, 0, 1, 0); INSERT INTO DistribucionPruebaCurr VALUES (1, 1, 1), (1, 2, 2);")
                ' Questions are imported first. The teacher's ids 1 and 2 become base ids 3 and 4,
                ' and the group and test assertions below expect exactly those ids in their links.
                ConexionProf.importaPregBase(base, prof, rtf, datos)
                ' relpreg now holds the links importaPregBase found: question 2 is this teacher's, question 9 is in no group.
                ConexionProf.exportaPregEnGrupo(base, colec)
                ' Teacher group 1 becomes base group 2, and its statement is copied from datos
                ' under the new id.
                ConexionProf.importaGrupos(base, prof, rtf, datos)
                ConexionProf.importaPregEnGrupo(base, prof)
                ' Teacher test 1 becomes base test 2, and its form and distribution rows are
                ' rewritten to the new test id and question ids.
                ConexionProf.importaCurrBase(base, prof, rtf, datos)
                ' The PSU and SIMCE base tests in prof came from base marked EnColegio 1, and the
                ' count check below expects base to still hold one of each after these imports.
                ConexionProf.importaPSUBase(base, prof, rtf, datos)
                ConexionProf.importaSIMCEBase(base, prof, rtf, datos)
            End Sub)
        ' No message may appear during the whole export and import sequence.
        Assert.Empty(vistos)

        ' The teacher database: the catalogue with the central ids, tests marked as the school's.
        Assert.Equal("12|1,3|1:Transversal,2:Números|2-3|1:Enteros|2-1|1:Transversal,2:Resolver|2-3|1:Ana:11111111-1|1:PSU Mat:80|1:SIMCE Mat:250|1:2020:600|1-3|1:Ensayo PSU:1|1:Ensayo SIMCE:1",
            V(prof, "SELECT CONCAT_WS('|', (SELECT COUNT(*) FROM Grados WHERE IdGrado <= 12), (SELECT GROUP_CONCAT(IdRel ORDER BY IdRel) FROM RelAsigGrad)," &
                "(SELECT GROUP_CONCAT(IdEje, ':', Nombre ORDER BY IdEje) FROM Ejes), (SELECT GROUP_CONCAT(IdEje, '-', IdRel) FROM EjesEnRel)," &
                "(SELECT GROUP_CONCAT(IdSubeje, ':', Nombre) FROM Subejes), (SELECT GROUP_CONCAT(IdEje, '-', IdSubeje) FROM RelEjesSubejes)," &
                "(SELECT GROUP_CONCAT(IdHabilidad, ':', Nombre ORDER BY IdHabilidad) FROM Habilidades), (SELECT GROUP_CONCAT(IdHabilidad, '-', IdRel) FROM HabsEnRel)," &
                "(SELECT GROUP_CONCAT(IdProfesor, ':', Nombre, ':', Rut) FROM Profesores), (SELECT GROUP_CONCAT(IdEnsayo, ':', Nombre, ':', NumPreg) FROM EnsayosPSU)," &
                "(SELECT GROUP_CONCAT(IdEnsayo, ':', Nombre, ':', C1) FROM EnsayosSIMCE), (SELECT GROUP_CONCAT(IdEnsayo, ':', Anno, ':', PS) FROM AnnoPSU)," &
                "(SELECT GROUP_CONCAT(IdEnsayo, '-', IdRel) FROM DistEnsayosPSU), (SELECT GROUP_CONCAT(IdPruebaBase, ':', Nombre, ':', EnColegio) FROM PruebasPSUBase)," &
                "(SELECT GROUP_CONCAT(IdPruebaBase, ':', Nombre, ':', EnColegio) FROM PruebasSIMCEBase))"))
        ' The bundle: one section per table, the teacher's own question 2 left out, the files beside it.
        Dim secciones = colec.Split("#"c)
        ' colec ends with #, hence the trailing empty piece. Each section is Name=, then the
        ' column names joined by &, then $, then rows of &-joined values, each row closed by %.
        Assert.Equal({"Asignaturas", "PreguntasBase", "Grupos", "PruebasCurrBase", "DistribucionPruebaCurr", "FormasPruebaCurr", "PreguntaEnGrupo", ""},
                     secciones.Select(Function(s) s.Split("="c)(0)))
        Assert.StartsWith("Asignaturas=IdAsignatura&Nombre&", secciones(0))
        ' The subject row carries two more fields than the two inserted columns. Boolean values
        ' are written as True or False.
        Assert.Contains("$1&Matemática&1&True%", secciones(0))
        Assert.Contains("$1&Suma&", secciones(1))
        Assert.DoesNotContain("Resta", secciones(1))
        Assert.EndsWith("$1&Operaciones&False%", secciones(2))
        Assert.Contains("$1&Prueba central&3&1&", secciones(3))
        ' With one test of one question, the distribution and the forms each hold one row, and the
        ' form row marks alternative A with 1.
        Assert.Equal("DistribucionPruebaCurr=IdPruebaBase&Pregunta&IdPregunta$1&1&1%", secciones(4))
        Assert.Equal("FormasPruebaCurr=IdPruebaBase&Forma&Pregunta&A&B&C&D&E$1&1&1&1&0&0&0&0%", secciones(5))
        Assert.Equal("PreguntaEnGrupo=IdGrupo&IdPregunta$1&2%", secciones(6))
        ' Only question 1's six files and the two statements reach destino/Data, under their
        ' source names. The ordinal sort puts 1_ALt before 1_Enunciado before 1_Pregunta, because
        ' A < E < P.
        Assert.Equal({"1_ALtA.rtf", "1_ALtB.rtf", "1_ALtC.rtf", "1_ALtD.rtf", "1_ALtE.rtf", "1_EnunciadoGrupoPreguntas.rtf", "1_EnunciadoPrueba.rtf", "1_Pregunta.rtf"},
                     Directory.GetFiles(destino & "Data").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))

        ' Back in base: new ids, the files renamed to them, the links by serie, the test's forms and questions mapped.
        Assert.Equal("3:Mult:1,4:Div:1", V(base, "SELECT GROUP_CONCAT(IdPregunta, ':', Nombre, ':', EnColegio ORDER BY IdPregunta) FROM PreguntasBase WHERE IdPregunta > 2"))
        ' Teacher ids 1 and 2 (IdPregProf) are linked to base ids 3 and 4 under serie S1.
        Assert.Equal("S1:1:3,S1:2:4", V(base, "SELECT GROUP_CONCAT(Serie, ':', IdPregProf, ':', IdPregunta ORDER BY IdPregunta) FROM PreguntasProfesor WHERE IdPregunta IS NOT NULL"))
        ' Base question 4 is the teacher's question 2, so its alternative E file holds the text
        ' written for 2_ALtE in datos.
        Assert.Equal("2_ALtE", File.ReadAllText(rtf & "4_ALtE.rtf"))
        ' Teacher group 1 arrives as base group 2, marked EnColegio 1 and linked as S1:1:2.
        Assert.Equal("2:Mis preguntas:1|S1:1:2", V(base, "SELECT CONCAT((SELECT CONCAT(IdGrupo, ':', Nombre, ':', EnColegio) FROM Grupos WHERE IdGrupo = 2), '|', (SELECT CONCAT(Serie, ':', IdGrupProf, ':', IdGrupo) FROM GruposProfesor))"))
        Assert.Equal("grupo profe", File.ReadAllText(rtf & "2_EnunciadoGrupoPreguntas.rtf"))
        ' The central links 1-1 and 1-2 stay, and the teacher's group with questions 1 and 2
        ' arrives as group 2 with questions 3 and 4.
        Assert.Equal("1-1,1-2,2-3,2-4", V(base, "SELECT GROUP_CONCAT(IdGrupo, '-', IdPregunta ORDER BY IdGrupo, IdPregunta) FROM PreguntaEnGrupo"))
        ' Test 2 keeps the teacher's answer marks per question (C for 1, D for 2) and points its
        ' questions 1 and 2 at base questions 3 and 4.
        Assert.Equal("2:Prueba profe:1|1:0,0,1,0,0;2:0,0,0,1,0|1:3,2:4", V(base, "SELECT CONCAT_WS('|', (SELECT CONCAT(IdPruebaBase, ':', Nombre, ':', EnColegio) FROM PruebasCurrBase WHERE IdPruebaBase = 2)," &
            "(SELECT GROUP_CONCAT(Pregunta, ':', CONCAT_WS(',', A, B, C, D, E) ORDER BY Pregunta SEPARATOR ';') FROM FormasPruebaCurr WHERE IdPruebaBase = 2)," &
            "(SELECT GROUP_CONCAT(Pregunta, ':', IdPregunta ORDER BY Pregunta) FROM DistribucionPruebaCurr WHERE IdPruebaBase = 2))"))
        ' The statement comes from the teacher's datos file, not from the central file of test 1
        ' already in rtf.
        Assert.Equal("prueba profe", File.ReadAllText(rtf & "2_EnunciadoPrueba.rtf"))
        ' The PSU and SIMCE tests that came from base are the school's (EnColegio 1) and do not travel back.
        Assert.Equal("1|1", V(base, "SELECT CONCAT((SELECT COUNT(*) FROM PruebasPSUBase), '|', (SELECT COUNT(*) FROM PruebasSIMCEBase))"))
    End Sub

    <Fact>
    Public Sub ImportarDeNuevoTraeSoloLoNuevo()
        Dim base = BaseDatos.Nueva("t_i15_base")
        Dim prof = BaseDatos.Nueva("t_i15_prof", "prof.sql")
        Dim rtf = Carpeta("t_i15_rtf")
        Dim datos = Carpeta("t_i15_datos")
        Pregunta(datos, 1) : Pregunta(datos, 2)
        File.WriteAllText(datos & "1_EnunciadoGrupoPreguntas.rtf", "g1")
        File.WriteAllText(datos & "2_EnunciadoGrupoPreguntas.rtf", "g2")
        ' The teacher rows take id 1 by auto-numbering. Base holds no questions or groups yet, so
        ' the first import also gives them base id 1.
        BaseDatos.Ejecutar(prof, "INSERT INTO Serie VALUES ('S2'); INSERT INTO PreguntasBase(Nombre) VALUES ('Uno'); INSERT INTO Grupos(Nombre) VALUES ('G1')")
        ' Both imports sit in one action so that the same pair can run twice.
        Dim importa = Sub()
                          ConexionProf.importaPregBase(base, prof, rtf, datos)
                          ConexionProf.importaGrupos(base, prof, rtf, datos)
                      End Sub
        Dim vistos = Dialogos.Cerrar(
            Sub()
                importa()
                ' Adds one new question and one new group between the two runs.
                BaseDatos.Ejecutar(prof, "INSERT INTO PreguntasBase(Nombre) VALUES ('Dos'); INSERT INTO Grupos(Nombre) VALUES ('G2')")
                importa()
            End Sub)
        Assert.Empty(vistos)
        ' Each item appears once in base and once in the links. The second run adds only Dos and
        ' G2 and skips what is already linked under S2.
        Assert.Equal("Uno,Dos|S2:1,S2:2|G1,G2|S2:1,S2:2",
            V(base, "SELECT CONCAT_WS('|', (SELECT GROUP_CONCAT(Nombre ORDER BY IdPregunta) FROM PreguntasBase), (SELECT GROUP_CONCAT(Serie, ':', IdPregProf ORDER BY IdPregProf) FROM PreguntasProfesor)," &
                "(SELECT GROUP_CONCAT(Nombre ORDER BY IdGrupo) FROM Grupos), (SELECT GROUP_CONCAT(Serie, ':', IdGrupProf ORDER BY IdGrupProf) FROM GruposProfesor))"))
        ' A question that base cannot hold stops the import: no files and no link under another id.
        Pregunta(datos, 3)
        BaseDatos.Ejecutar(prof, "INSERT INTO PreguntasBase(Nombre, DificultadM) VALUES ('Tres', 100000000)")
        ' Exactly one message is shown for the question that fails.
        Assert.Single(Dialogos.Cerrar(Sub() ConexionProf.importaPregBase(base, prof, rtf, datos)))
        ' The links still end at S2:2:2, and 2_Pregunta.rtf in rtf still holds 2_Pregunta, so
        ' question 3's files were not written over id 2.
        Assert.Equal("S2:1:1,S2:2:2|2_Pregunta", V(base, "SELECT GROUP_CONCAT(Serie, ':', IdPregProf, ':', IdPregunta ORDER BY IdPregProf) FROM PreguntasProfesor") & "|" & File.ReadAllText(rtf & "2_Pregunta.rtf"))
    End Sub

    ''' <summary>Two tests to write: the second row keeps all its columns after the first one's sections.</summary>
    <Fact>
    Public Sub ExportaDosPruebasConTodasSusColumnas()
        Dim base = BaseDatos.Nueva("t_i29_base")
        ' Seeds two tests, with only the first one having a form row and a distribution row.
        BaseDatos.Ejecutar(base, "INSERT INTO PruebasCurrBase(IdPruebaBase, Nombre, IdRel, IdProfesor, Fecha, PregC) VALUES (1, 'Uno', 3, 1, '2024-03-01', 1), (2, 'Dos', 3, 1, '2024-03-02', 1);" &
            "INSERT INTO FormasPruebaCurr VALUES (1, 1, 1, 1, 0, 0, 0, 0); INSERT INTO DistribucionPruebaCurr VALUES (1, 1, 1);")
        Dim rtf = Carpeta("t_i29_rtf")
        File.WriteAllText(rtf & "1_EnunciadoPrueba.rtf", "1")
        File.WriteAllText(rtf & "2_EnunciadoPrueba.rtf", "2")
        Dim destino = Carpeta("t_i29_destino")
        Directory.CreateDirectory(destino & "Data")
        ' colec starts empty, and the DataSet's PruebasCurrColegio table matches the Curr kind.
        Dim colec = "", ds As New DataSet
        ds.Tables.Add("PruebasCurrColegio")
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionProf.exportaPruebasBase(base, ds, rtf, destino, colec, "Curr", "S1")))
        ' The first section is PruebasCurrBase. Splitting it on $ leaves the header in piece 0 and
        ' all rows in piece 1, where % separates one row from the next.
        Dim pruebas = colec.Split("#"c)(0).Split("$"c)
        ' The header's column count must equal the field count of the second row, test 2 (Dos).
        Assert.Equal(pruebas(0).Split("&"c).Length, pruebas(1).Split("%"c)(1).Split("&"c).Length)
    End Sub
    ''' <summary>Two teachers whose items share local ids: each one's question, group and test come in under its own serie.</summary>
    <Fact>
    Public Sub DosProfesoresConLosMismosIdsLocalesSeImportanPorSerie()
        ' A fresh base with no questions, groups or tests, so imported ids start at 1.
        Dim base = BaseDatos.Nueva("t_i19_base")
        Dim rtf = Carpeta("t_i19_rtf")
        For Each s In {"S1", "S2"}
            ' Each teacher gets their own database and serie, yet both number their question,
            ' group and test as 1.
            Dim prof = BaseDatos.Nueva("t_i19_" & s, "prof.sql")
            BaseDatos.Ejecutar(prof, "INSERT INTO Serie VALUES ('" & s & "');" &
                "INSERT INTO PreguntasBase(IdPregunta, Nombre, IdRel, IdProfesor, Corr) VALUES (1, 'P" & s & "', 3, 1, 'A');" &
                "INSERT INTO Grupos(IdGrupo, Nombre) VALUES (1, 'G" & s & "'); INSERT INTO PreguntaEnGrupo VALUES (1, 1);" &
                "INSERT INTO PruebasCurrBase(IdPruebaBase, Nombre, IdRel, IdProfesor, Fecha, PregC) VALUES (1, 'T" & s & "', 3, 1, '2024-04-01', 1);" &
                "INSERT INTO FormasPruebaCurr VALUES (1, 1, 1, 1, 0, 0, 0, 0); INSERT INTO DistribucionPruebaCurr VALUES (1, 1, 1);")
            ' The same datos folder is wiped and refilled for each teacher.
            Dim datos = Carpeta("t_i19_datos")
            Pregunta(datos, 1)
            File.WriteAllText(datos & "1_EnunciadoGrupoPreguntas.rtf", "g")
            File.WriteAllText(datos & "1_EnunciadoPrueba.rtf", "t")
            Assert.Empty(Dialogos.Cerrar(
                Sub()
                    ' Uses the same import order as the full bundle test: questions, then groups,
                    ' group links and tests.
                    ConexionProf.importaPregBase(base, prof, rtf, datos)
                    ConexionProf.importaGrupos(base, prof, rtf, datos)
                    ConexionProf.importaPregEnGrupo(base, prof)
                    ConexionProf.importaCurrBase(base, prof, rtf, datos)
                End Sub))
        Next
        ' Identical local ids are told apart by serie: S1's question 1 becomes base 1, and S2's
        ' question 1 becomes base 2.
        Assert.Equal("S1:1:1,S2:1:2", V(base, "SELECT GROUP_CONCAT(Serie, ':', IdPregProf, ':', IdPregunta ORDER BY IdPregunta) FROM PreguntasProfesor"))
        ' Each teacher's group holds only that teacher's question. The next check expects the same
        ' of each test's distribution.
        Assert.Equal("GS1:1,GS2:2", V(base, "SELECT GROUP_CONCAT(G.Nombre, ':', P.IdPregunta ORDER BY G.IdGrupo) FROM Grupos G JOIN PreguntaEnGrupo P ON P.IdGrupo = G.IdGrupo"))
        Assert.Equal("TS1:1,TS2:2", V(base, "SELECT GROUP_CONCAT(T.Nombre, ':', D.IdPregunta ORDER BY T.IdPruebaBase) FROM PruebasCurrBase T JOIN DistribucionPruebaCurr D ON D.IdPruebaBase = T.IdPruebaBase"))
    End Sub
End Class
