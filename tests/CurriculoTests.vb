''' <summary>
''' Issue 6: the curriculum catalogue (subjects, grades, axes, areas, skills, objectives, indicators, units, PTU and
''' university catalogues), on a school database seeded here.
''' </summary>
Public Class CurriculoTests
    ''' <summary>
    ''' The asserts rely on fixed ids in this seed. Relation 10 is Lenguaje in grade 1, 11 Lenguaje
    ''' in grade 2, and 20 Filosofía in the added grade 13. Units 5 (number 1, semester 1) and 6
    ''' (number 2, semester 2) belong to relation 10. Axis 4, area 3 and skill 3 are marked PME, and
    ''' OAE 3 is the OAT one. The DELETE leaves subjects 2 and 16 as the only ones. Grades 1 and 2
    ''' and axis 1 already exist in the database BaseDatos.Nueva builds.
    ''' </summary>
    Private Const Semilla As String = "
INSERT INTO Grados VALUES (13,'Electivo');
DELETE FROM Asignaturas;
INSERT INTO Asignaturas (IdAsignatura, Nombre) VALUES (2,'Lenguaje'),(16,'Filosofía');
INSERT INTO RelAsigGrad VALUES (10,2,1),(11,2,2),(20,16,13);
INSERT INTO Unidades (IdUnidad, IdRel, Numero, Nombre, Semestre) VALUES (5,10,1,'Unidad Uno',1),(6,10,2,'Unidad Dos',2);
INSERT INTO Ejes (IdEje, Nombre, Mineduc, PME) VALUES (2,'Lectura',1,0),(3,'Escritura',0,0),(4,'Eje PME',0,1);
INSERT INTO EjesEnRel VALUES (1,10),(2,10),(3,10),(4,10);
INSERT INTO Areas (IdArea, Nombre, IdRel, PME) VALUES (2,'Comprensión',10,0),(3,'Area PME',10,1);
INSERT INTO RelEjesAreas VALUES (2,2),(4,3);
INSERT INTO Subejes (IdSubeje, Clave, Nombre) VALUES (2,'S1','Sub uno');
INSERT INTO RelEjesSubejes VALUES (2,2);
INSERT INTO Habilidades (IdHabilidad, Nombre, Mineduc, PME) VALUES (2,'Analizar',1,0),(3,'Hab PME',0,1);
INSERT INTO HabsEnRel VALUES (1,10),(2,10),(3,10);
INSERT INTO RelUnidadHabs VALUES (5,2);
INSERT INTO OAE (IdOAE, Nombre, Detalle, OAT) VALUES (2,'OA 1','Leer textos',0),(3,'OAT 1','Convivir',1);
INSERT INTO RelUnidadOAE VALUES (5,2),(5,3);
INSERT INTO RelEjesOAE VALUES (2,2);
INSERT INTO RelAreasOAE VALUES (2,2);
INSERT INTO RelEjesUnidades VALUES (2,5);
INSERT INTO RelUnidadEje VALUES (5,2);
INSERT INTO RelGuiaOAE VALUES (9,2);
INSERT INTO IndicadoresEvaluacion (IdIndicador, Nombre, Detalle) VALUES (2,'Ind 1','Identifica ideas');
INSERT INTO RelOAEIndicador VALUES (2,2);
INSERT INTO OAH (IdOAH, Nombre, Detalle, IdRel) VALUES (2,'OAH 1','Analiza',10);
INSERT INTO RelHabsOAH VALUES (2,2);
INSERT INTO RelUnidadOAH VALUES (5,2);
INSERT INTO IndicadorOAH (IdIndicador, Nombre, Detalle) VALUES (2,'IndOAH 1','Compara');
INSERT INTO RelOAHIndicador VALUES (2,2);
INSERT INTO EjesPTU VALUES (1,'Eje PTU',1,7);
INSERT INTO AreasPTU VALUES (1,'Transversal PTU',1,0),(2,'Area PTU',1,1);
INSERT INTO HabilidadesPTU VALUES (1,'Hab PTU',1,7);
INSERT INTO OAHPTU (IdOAH, Nombre, IdHabilidad) VALUES (1,'OAH PTU',1);
INSERT INTO EjesUniversitario VALUES (1,'Eje Uni',1,10);
INSERT INTO AreasUniversitario VALUES (1,'Transversal Uni',1,0),(2,'Area Uni',1,1);
INSERT INTO HabilidadesUniversitario VALUES (1,'Hab Uni',1,10);
INSERT INTO OAHUniversitario (IdOAH, Nombre, IdHabilidad) VALUES (1,'OAH Uni',1);
INSERT INTO EnsayosPME (IdEnsayo, Nombre) VALUES (1,'PME 2024');
INSERT INTO DistEnsayosPME VALUES (1,10);
INSERT INTO HabilidadCognitiva VALUES (1,'Recordar',2);"

    ''' <summary>
    ''' Called at the start of every test. The asserts on new ids (5 for addEje, 4 for addHab, 17
    ''' for ver_asig) assume this seed is the only data added to the database Nueva builds.
    ''' </summary>
    Private Shared Function Base() As String
        Dim r = BaseDatos.Nueva("t_i6_curriculo")
        BaseDatos.Ejecutar(r, Semilla)
        Return r
    End Function

    ''' <summary>The values of one column, joined with commas.</summary>
    Private Shared Function Col(dt As DataTable, Optional c As Object = 0) As String
        ' c is either a column index or a column name. An empty table gives "", and a null cell
        ' gives an empty entry, because DBNull.ToString is "".
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(f) f(c).ToString))
    End Function

    <Fact>
    Public Sub SelectoresDeAsignaturaYGrado()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Only the two subjects left by the seed's DELETE appear.
                Assert.Equal("Lenguaje,Filosofía", Col(ConexionDB.loadAsig(r)))
                Assert.Equal("1,2", Col(ConexionDB.loadGrads(r, 2), "IdGrado"))
                ' loadAsigOtras returns only subject 16, and loadGradsOtros gives its single
                ' relation 20.
                Assert.Equal("16", Col(ConexionDB.loadAsigOtras(r), 1))
                Assert.Equal("20", Col(ConexionDB.loadGradsOtros(r, 16), 1))
                ' Subject 2 with grade 2 is relation 11, and relation 11 leads back to subject 2.
                Assert.Equal({11, 2}, {ConexionDB.loadIdrel(r, 2, 2), ConexionDB.loadIdAsig(11, r)})
                Assert.Equal({"2", "Lenguaje", "Lenguaje", "Segundo Básico"}, {ConexionDB.id_asig(11, r), ConexionDB.nombre_asig(11, r), ConexionDB.nombre_asignatura(2, r), ConexionDB.nombre_grado(11, r)})
                Assert.Equal("1,2", Col(ConexionDB.loadSemestres(r, 10)))
                Assert.Equal({"Unidad Uno", "Unidad Dos"}, ConexionDB.autocompletar_unidad(r, 10).Cast(Of String).ToArray())
            End Sub))
    End Sub

    <Fact>
    Public Sub NombreDetalleYPadreDeUnItem()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                Assert.Equal({"Lectura", "Eje PTU", "Eje Uni"}, {ConexionDB.nombre_eje(2, r), ConexionDB.nombre_ejePTU(1, r), ConexionDB.nombre_ejeUniversitario(1, r)})
                ' Parents resolved from the relation tables: axis 2 belongs to subject 2, OAE 2
                ' hangs from axis 2 and area 2, and OAH 2 from unit 5.
                Assert.Equal({2, 2, 2, 5}, {ConexionDB.asig_eje(2, r), ConexionDB.ideje_oae(2, r), ConexionDB.idarea_oae(2, r), ConexionDB.unidad_oah(2, r)})
                Assert.Equal({"Analizar", "Hab PTU", "Hab Uni"}, {ConexionDB.nombre_habilidad(2, r), ConexionDB.nombre_habilidadPTU(1, r), ConexionDB.nombre_habilidadUniversitaria(1, r)})
                Assert.Equal({"OAH 1", "OAH PTU", "OAH Uni", "Analiza", "IndOAH 1", "Compara", "OAH 1", "Analiza"},
                             {ConexionDB.nombre_oah(2, r), ConexionDB.nombre_oahPTU(1, r), ConexionDB.nombre_oahUniversitario(1, r), ConexionDB.detalle_oah(2, r),
                              ConexionDB.nombre_ind_oah(2, r), ConexionDB.detalle_ind_oah(2, r), ConexionDB.OAH_nombre(2, r), ConexionDB.OAH_detalle(2, r)})
                ' avanzado_oae joins the name of unit 5 with the subject and grade of its relation
                ' 10.
                Assert.Equal({"OA 1", "Leer textos", "Unidad Uno, Lenguaje - Primero Básico", "Ind 1", "Identifica ideas", "S1", "Sub uno"},
                             {ConexionDB.nombre_oae(2, r), ConexionDB.detalle_oae(2, r), ConexionDB.avanzado_oae(2, r), ConexionDB.indicador_nombre(2, r),
                              ConexionDB.indicador_detalle(2, r), ConexionDB.clave_Subeje(2, r), ConexionDB.nombre_Subeje(2, r)})
                Assert.Equal({"Comprensión", "Area PTU", "Area Uni", "Unidad Uno", "2"},
                             {ConexionDB.nombre_area(2, r), ConexionDB.nombre_areaPTU(2, r), ConexionDB.nombre_areaUniversitario(2, r), ConexionDB.nombre_unidad(5, r), ConexionDB.eje_oae(2, r)})
                ' Unit 5 is on relation 10, and unit 6 carries number 2 and semester 2. OAE 2 is
                ' in unit 5, and unit 5 leads to subject 2.
                Assert.Equal({10, 2, 2, 5, 2}, {ConexionDB.idrel_unidad(5, r), ConexionDB.numero_unidad(6, r), ConexionDB.semestre_unidad(6, r), ConexionDB.unidad_oae(2, r), ConexionDB.unidad_asig(5, r)})
                Assert.Equal({"Lectura", "Lectura", "Lectura"}, {Col(ConexionDB.LoadEjesUnidad(r, 5)), ConexionDB.Eje_De_oae(2, r), ConexionDB.eje_de_OAH_nombre(2, r)})
                Dim guia = ConexionDB.loadOAEDispGuia(r, 9, 10)
                ' OA 1, linked to guide 9 by the seed, lands in the second table and OAT 1 in the
                ' first. Each label appends the number of unit 5.
                Assert.Equal({"OAT 1 (Unidad 1)", "OA 1 (Unidad 1)"}, {Col(guia.Tables(0), 1), Col(guia.Tables(1), 1)})
            End Sub))
    End Sub

    <Fact>
    Public Sub ItemAusenteDaVacioOCeroConUnAviso()
        Dim r = Base()
        Dim valores As Object() = {}
        ' Each of the five lookups of the absent id 99 falls back to "" or 0 and shows one
        ' message, so five are collected.
        Dim vistos = Dialogos.Cerrar(Sub() valores = {ConexionDB.nombre_eje(99, r), ConexionDB.idrel_unidad(99, r), ConexionDB.unidad_oae(99, r), ConexionDB.unidad_asig(99, r), ConexionDB.unidad_oah(99, r)})
        Assert.Equal(New Object() {"", 0, 0, 0, 0}, valores)
        Assert.Equal(5, vistos.Count)
    End Sub

    <Fact>
    Public Sub ListasParaEtiquetarPreguntas()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Relation 10 holds axes 1 to 4. The lists differ in which of them they keep, in
                ' descending id.
                Assert.Equal({"4,3,2", "2", "4,3", "4,3,2,1"}, {Col(ConexionDB.loadEjesRel(r, 10), 1), Col(ConexionDB.loadEjesRelTCurr(r, 10)), Col(ConexionDB.loadEjesRelTDiag(r, 10)), Col(ConexionDB.loadEjesIdrelActTodos(r, 10))})
                Assert.Equal({"2", "1", "3", "2", "2", "2", "3"}, {Col(ConexionDB.loadAreasTodas(r, 2)), Col(ConexionDB.loadAreasTodas(r, 3)), Col(ConexionDB.loadAreasPME(r, 4)), Col(ConexionDB.loadAreasDiag(r, 2)),
                                                                 Col(ConexionDB.loadAreasAct(r, 2), 1), Col(ConexionDB.loadAreasActTodas(r, 2)), Col(ConexionDB.loadAreasActTodas(r, 4, pme:=1))})
                Assert.Equal({"6,5", "1,6,5", "6,5", "5", "5,6", "6,5"}, {Col(ConexionDB.loadUnidadesAct(r, 10)), Col(ConexionDB.loadUnidadesActTodas(r, 10)), Col(ConexionDB.loadUnidadesOATdisp(r, 10)),
                                                                        Col(ConexionDB.loadUnidadesOAT(r, 3, 10)), Col(ConexionDB.loadUnidadesAsigCurr(r, 10)), Col(ConexionDB.loadUnidadesAsig(r, 10))})
                ' The Curr label puts unit 5's number and semester ahead of its name.
                Assert.Equal(" (Unidad 1 / Semestre 1) Unidad Uno", ConexionDB.loadUnidadesAsigCurr(r, 10).Rows(0)("Nombre"))
                ' OAE 3 is the OAT of unit 5: loadOAE leaves it out, loadOAT on relation 10 finds
                ' it, and the Act lists include both.
                Assert.Equal({"2", "2", "3", "2,3", "2,3", "2,3"}, {Col(ConexionDB.loadOAE(r, 5)), Col(ConexionDB.loadHabilidadesUnid(r, 5)), Col(ConexionDB.loadOAT(r, 10)),
                                                                  Col(ConexionDB.loadOAEAct(r, 5)), Col(ConexionDB.loadOAEActTodos(r, 5)), Col(ConexionDB.loadOAEeje(r, 2))})
                Assert.Equal({"2", "2", "2", "2", "2"}, {Col(ConexionDB.loadIndicadores(r, 2)), Col(ConexionDB.loadIndicadoresAct(r, 2)), Col(ConexionDB.loadIndicadoresActTodos(r, 2)),
                                                         Col(ConexionDB.loadIndicadoresOAHAct(r, 2)), Col(ConexionDB.loadIndicadoresOAHActTodos(r, 2))})
                Assert.Equal({"2", "3", "2", "2,1", "2,1"}, {Col(ConexionDB.loadAreasActTodos(r, 2, 10)), Col(ConexionDB.loadAreasActTodosPME(r, 4, 10)), Col(ConexionDB.loadAreasActTodosPSU(r, "PSU", 2)),
                                                             Col(ConexionDB.loadAreasTodosActivasPTU(r, "PTU", 1)), Col(ConexionDB.loadAreasTodosActivasUniversitario(r, "Universitario", 1))})
                Assert.Equal({"2", "2", "2"}, {Col(ConexionDB.loadOAHAct(r, 2, 10, 5)), Col(ConexionDB.loadOAHAct(r, 2, 10, 0)), Col(ConexionDB.loadOAHActTodos(r, 2, 10, 0))})
                ' With unit 5 as the filter, only skill 2 remains, the one RelUnidadHabs links to
                ' that unit.
                Assert.Equal({"3", "1,2,3", "2"}, {Col(ConexionDB.loadHabsAsig(r, 10), 1), Col(ConexionDB.loadHabsAsigTodas(r, 10, 0)), Col(ConexionDB.loadHabsAsigTodas(r, 10, 5))})
            End Sub))
    End Sub

    <Fact>
    Public Sub VinculaUnidadesYGradosConObjetivosYHabilidades()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                Dim u = ConexionDB.loadUnidadesDisp(r, 2, 10), g = ConexionDB.loadgradosDispHabilidad(r, 2, 10), h = ConexionDB.loadUnidadesDispHabilidad(r, 2, 10)
                Assert.Equal({"6", "5", "11", "10", "6", "5"}, {Col(u.Tables(0), 1), Col(u.Tables(1), 1), Col(g.Tables(0), 1), Col(g.Tables(1), 1), Col(h.Tables(0), 1), Col(h.Tables(1), 1)})
                ' Skill 3 exists, subject 3 has none.
                Assert.Equal({True, True, False, False}, {ConexionDB.contarEjesAsig(r, 2), ConexionDB.contarHabAsig(r, 2), ConexionDB.contarEjesAsig(r, 16), ConexionDB.contarHabAsig(r, 3)})
                ' The largest axis and skill ids after seeding. addEje and addHab continue from
                ' them.
                Assert.Equal({4, 3}, {ConexionDB.maxIdEje(r), ConexionDB.maxIdHab(r)})
                Assert.Equal({"2", "2", "4,3,2", "4,3,2", "3,2", "5,6"}, {Col(ConexionDB.loadAsigEjes(r), 1), Col(ConexionDB.loadAsigHab(r), 1), Col(ConexionDB.loadEjesAsig(r, 2), 1),
                                                                        Col(ConexionDB.loadEjesRelT(r, 10)), Col(ConexionDB.loadAreasAsig(r, 10)), Col(ConexionDB.loadUnidadesRel(r, 10))})
            End Sub))
    End Sub

    <Fact>
    Public Sub CatalogoDeEjesAreasYSubejes()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Given all grades of subject 2 from loadGrads(r, 0, 2), the new axis takes id 5,
                ' one past the largest, and is placed on relations 10 and 11.
                Dim id = ConexionDB.addEje(r, "Oralidad", ConexionDB.loadGrads(r, 0, 2).Tables(0))
                Assert.Equal(5, id)
                Dim ds = ConexionDB.loadGrads(r, id, 2)
                ' No grade is left unassigned and both relations are assigned. The axis also gets
                ' a RelEjesAreas row for area 1.
                Assert.Equal({"", "10,11", "1"}, {Col(ds.Tables(0), 1), Col(ds.Tables(1), 1), Col(BaseDatos.Tabla(r, "SELECT IdArea FROM RelEjesAreas WHERE IdEje=5"))})
                ' Passing only relation 11 narrows the axis to that grade. The next call
                ' deactivates it, so the joined row reads Activo 0 on relation 11.
                ConexionDB.updateEje(r, ds.Tables(1).Select("IdRel=11").CopyToDataTable(), id, "Oralidad y escucha")
                ConexionDB.updateEje(r, False, id)
                ConexionDB.updateEjePME(r, 4, "Gestión PME")
                Assert.Equal("Oralidad y escucha|0|11", Col(BaseDatos.Tabla(r, "SELECT CONCAT(Nombre,'|',Activo,'|',IdRel) FROM Ejes NATURAL JOIN EjesEnRel WHERE IdEje=5")))
                Assert.Equal({"Lenguaje", "2", "16,2", "Gestión PME"}, {Col(ConexionDB.loadAsigs(r, id)), Col(ConexionDB.loadAsigsEje(r, id), 1), Col(ConexionDB.loadAsigsEje(r, 0), 1), ConexionDB.nombre_eje(4, r)})
                Assert.Equal("2", Col(ConexionDB.loadAreasEnsayo(r, 2, 0), 1))
                ConexionDB.updateArea(r, False, 2)
                ' Once area 2 is deactivated, loadAreasEnsayo no longer returns it.
                Assert.Equal(0, ConexionDB.loadAreasEnsayo(r, 2, 0).Rows.Count)
                Assert.Equal("Sub uno|2|True", String.Join("|", ConexionDB.loadSubEjes(r, 0).Rows(0).ItemArray.Take(3)))
                ConexionDB.updateSubeje(r, False, 2)
                Assert.Equal(False, ConexionDB.loadSubEjes(r, 0).Rows(0)("Activo"))
                Dim lista As New ListBox
                lista.Items.Add("Liderazgo")
                ' The list entry becomes a PME area of the new axis 6, next to a non-PME
                ' Transversal area, as the following assert shows.
                ConexionDB.addEjePME(r, "Gestión", lista, 2, 1, 4)
                ConexionDB.updateHabPME(r, 3, "Convivencia")
                Assert.Equal({"True", "Liderazgo|1,Transversal|0", "39,40", "Convivencia"}, {Col(BaseDatos.Tabla(r, "SELECT PME FROM Ejes WHERE IdEje=6")),
                             Col(BaseDatos.Tabla(r, "SELECT CONCAT(A.Nombre,'|',A.PME) FROM RelEjesAreas R JOIN Areas A USING (IdArea) WHERE R.IdEje=6 ORDER BY A.Nombre")),
                             Col(BaseDatos.Tabla(r, "SELECT IdRel FROM EjesEnRel WHERE IdEje=6 ORDER BY IdRel")), ConexionDB.nombre_habilidad(3, r)})
                ' A PME skill gets its grades but no areas: those hang only from axes.
                Dim areas = BaseDatos.Valor(r, "SELECT COUNT(*) FROM RelEjesAreas")
                ConexionDB.addEjePME(r, "Diálogo", lista, 2, 2, 4)
                ' The area count was taken before this call, so the assert holds however many area
                ' links existed already.
                Assert.Equal({areas, 2L}, {BaseDatos.Valor(r, "SELECT COUNT(*) FROM RelEjesAreas"), BaseDatos.Valor(r, "SELECT COUNT(*) FROM HabsEnRel NATURAL JOIN Habilidades WHERE Nombre='Diálogo'")})
            End Sub))
    End Sub

    <Fact>
    Public Sub CatalogoDeHabilidades()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' Only the two seeded skills, both on Lenguaje.
                Dim habs = ConexionDB.loadHabs(r)
                Assert.Equal({"2,3", "Lenguaje,Lenguaje", "2,3", "2", "16,2"}, {Col(habs, "IdHabilidad"), Col(habs, "Asignatura"), Col(ConexionDB.loadHabsV(r), 1),
                                                                             Col(ConexionDB.loadAsigsHab(r, 2), 1), Col(ConexionDB.loadAsigsHab(r, 0), 1)})
                Assert.False(habs.Columns("Activo").ReadOnly)
                ' The new skill takes id 4 and, like a new axis, starts with one link of its own:
                ' OAH 1 in RelHabsOAH.
                ConexionDB.addHab(r, "Evaluar", ConexionDB.loadGradsHab(r, 0, 2).Tables(0))
                Dim ds = ConexionDB.loadGradsHab(r, 4, 2)
                Assert.Equal({"", "10,11", "1"}, {Col(ds.Tables(0), 1), Col(ds.Tables(1), 1), Col(BaseDatos.Tabla(r, "SELECT IdOAH FROM RelHabsOAH WHERE IdHabilidad=4"))})
                ' Keeping only relation 10 and then deactivating leaves one row, Activo 0 on
                ' relation 10.
                ConexionDB.updateHab(r, ds.Tables(1).Select("IdRel=10").CopyToDataTable(), 4, "Evaluar fuentes")
                ConexionDB.updateHab(r, False, 4)
                Assert.Equal("Evaluar fuentes|0|10", Col(BaseDatos.Tabla(r, "SELECT CONCAT(Nombre,'|',Activo,'|',IdRel) FROM Habilidades NATURAL JOIN HabsEnRel WHERE IdHabilidad=4")))
                Assert.Equal("2", Col(ConexionDB.loadOAH(r, 2, 0), 1))
                ConexionDB.updateIndOAH(r, False, 2)
                Assert.Equal("1", Col(ConexionDB.loadIndicadoresOAHActTodos(r, 2)))
            End Sub))
    End Sub

    <Fact>
    Public Sub CatalogosCurricularPMEYCognitivo()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' loadEjes lists axes 3 and 2 while loadEjesV also shows the PME axis 4. The PME
                ' lists pair axis 4 and skill 3 with the seeded trial 1, whose distribution names
                ' relation 10.
                Assert.Equal({"3,2", "Lenguaje,Lenguaje", "4,3,2", "4|PME 2024|1", "3|PME 2024|3", "Recordar"},
                             {Col(ConexionDB.loadEjes(r), "IdEje"), Col(ConexionDB.loadEjes(r), "Asignatura"), Col(ConexionDB.loadEjesV(r), 1),
                              String.Join("|", ConexionDB.loadEjesPME(r).Rows(0)("Id"), ConexionDB.loadEjesPME(r).Rows(0)("Ensayo"), ConexionDB.loadEjesPME(r).Rows(0)("Tipo2")),
                              String.Join("|", ConexionDB.loadHabPME(r).Rows(0)("Id"), ConexionDB.loadHabPME(r).Rows(0)("Ensayo"), ConexionDB.loadHabPME(r).Rows(0)("Tipo2")),
                              Col(ConexionDB.loadHabilidadesCognitivasTodas(r, 2), 1)})
            End Sub))
    End Sub

    <Fact>
    Public Sub CatalogosPTUYUniversitario()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' addEjePTU and addHabilidadPTU return the next id, 2, and the spaces around the
                ' axis name are dropped, as the list below shows. addAreaPTU's 1 is not that id:
                ' its area takes 3, so InsertAreaPtu's area gets 4.
                Assert.Equal({2, 1, 2}, {ConexionDB.addEjePTU(r, " Eje PTU 2 ", "7"), ConexionDB.addAreaPTU(r, "Area B", "2"), ConexionDB.addHabilidadPTU(r, "Hab PTU 2", "7")})
                ' InsertOAHPtu links OAH 2 to skill 3, the one InsertHabilidadPtu just made.
                Assert.Equal({3, 3, 4, 2}, {ConexionDB.InsertEjePtu(r, "Eje PTU 3", 7), ConexionDB.InsertHabilidadPtu(r, "Hab PTU 3", 7), ConexionDB.InsertAreaPtu(r, "Area C", 3), ConexionDB.InsertOAHPtu(r, "OAH PTU 2", 3)})
                ' The secondary list for axis 2 holds only Area B, added above.
                Assert.Equal({"Eje PTU,Eje PTU 2,Eje PTU 3", "1,2,3", "Area B", "1", "2"},
                             {Col(ConexionDB.loadEshPrincipalTodosPTU(r, 7, "Ejes"), 1), Col(ConexionDB.loadEshPrincipalTodosPTU(r, 7, "Habilidades")),
                              Col(ConexionDB.loadEshSecundarioTodosPTU(r, 7, "Eje", "Area", 2), 1), Col(ConexionDB.loadEshPrincipalTodosUNI(r, 10, "Ejes")),
                              Col(ConexionDB.loadEshSecundarioTodosUNI(r, 0, "Eje", "Area", 1))})
                Assert.Equal("OAH PTU 2|3", Col(BaseDatos.Tabla(r, "SELECT CONCAT(Nombre,'|',IdHabilidad) FROM OAHPTU WHERE IdOAH=2")))
            End Sub))
    End Sub

    <Fact>
    Public Sub UnidadesDeUnaPruebaFiltranElConteoDePruebas()
        Dim r = Base()
        ' Two tests on relation 10, with test 1 on unit 5 and test 2 on unit 6.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasCurr (IdPrueba, Nombre, IdRel) VALUES (1,'P1',10),(2,'P2',10); INSERT INTO UnidadesPruebasCurr VALUES (1,5),(2,6);")
        Dim n As Integer
        ' Limited to the units of test 1, only test 1 is counted.
        Assert.Empty(Dialogos.Cerrar(Sub() n = ConexionDB.nPruebas(10, "Curr", r, ConexionDB.unidadesPruebaCurr(1, r))))
        Assert.Equal(1, n)
    End Sub

    <Fact>
    Public Sub HabilidadPMENuevaQuedaEnLosGrados()
        Dim r = Base()
        ConexionDB.maxIdHab(r) ' points the shared connection at the database, as updateDB does before seeding
        ' insHabPME takes no connection argument. The new PME skill takes id 4 and gets relations
        ' 10 and 11.
        ConexionDB.insHabPME("Liderar", 10, 11)
        Assert.Equal("4-10,4-11", Col(BaseDatos.Tabla(r, "SELECT CONCAT(H.IdHabilidad,'-',R.IdRel) FROM Habilidades H JOIN HabsEnRel R USING (IdHabilidad) WHERE H.Nombre='Liderar' AND H.PME=1 ORDER BY R.IdRel")))
    End Sub

    <Fact>
    Public Sub AyudantesDeCargaBaseVinculanHabilidades()
        Dim r = Base()
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' comp_hab returns the existing id 2 for a known name on relation 10 and creates
                ' Sintetizar as 4 on relation 11. comp_habnew finds the same 2.
                Assert.Equal({2, 4, 2}, {CargaBase.comp_hab("Analizar", 10, r), CargaBase.comp_hab("Sintetizar", 11, r), CargaBase.comp_habnew("Analizar", 10, r)})
                ' Both calls add rows: skill 2 gains relation 11 and unit 6.
                Assert.Equal({True, True}, {CargaBase.com_HabsEnRel(11, 2, r), CargaBase.com_HabsEnRelUnidad(2, 6, r)})
                Assert.Equal("10,11", Col(BaseDatos.Tabla(r, "SELECT IdRel FROM HabsEnRel WHERE IdHabilidad=2 ORDER BY IdRel")))
                Assert.Equal("5,6", Col(BaseDatos.Tabla(r, "SELECT IdUnidad FROM RelUnidadHabs WHERE IdHabilidad=2 ORDER BY IdUnidad")))
                ' The delete undoes the unit 6 link, leaving unit 5.
                Assert.True(CargaBase.DELETEcom_HabsEnRelUnidad(2, 6, r))
                CargaBase.actualizarHabilidad(r, "Analizar textos", 2)
                CargaBase.actualizarHorasUnidad(r, 5, 8)
                Assert.Equal({"5", "Analizar textos", "8"}, {Col(BaseDatos.Tabla(r, "SELECT IdUnidad FROM RelUnidadHabs WHERE IdHabilidad=2")), ConexionDB.nombre_habilidad(2, r), Col(BaseDatos.Tabla(r, "SELECT Horas FROM Unidades WHERE IdUnidad=5"))})
                ' ver_asig finds Lenguaje as 2 and adds Música as 17, one past Filosofía's 16.
                Assert.Equal({2, 17}, {CargaBase.ver_asig("Lenguaje", r), CargaBase.ver_asig("Música", r)})
                Assert.Equal("11", Col(BaseDatos.Tabla(r, "SELECT IdRel FROM HabsEnRel WHERE IdHabilidad=4")))
            End Sub))
    End Sub
End Class
