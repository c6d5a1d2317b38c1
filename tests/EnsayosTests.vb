''' <summary>Ensayos (SIMCE, PSU, PTU and PME exam families), their conversion tables, axes and cut-offs.</summary>
Public Class EnsayosTests
    ''' <summary>
    ''' Joins rows with "|" and cells with spaces, so a whole table can be asserted as one string.
    ''' </summary>
    Private Shared Function Filas(t As DataTable) As String
        Return String.Join("|", t.AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray)))
    End Function

    ''' <summary>
    ''' A two-column table whose Id column carries the ids. Callers drop the Nombre column where the
    ''' code expects a one-column table.
    ''' </summary>
    Private Shared Function Rels(valores As Integer()) As DataTable
        Dim t As New DataTable
        t.Columns.Add("Nombre")
        t.Columns.Add("Id")
        For Each v In valores
            t.Rows.Add("x", v)
        Next
        Return t
    End Function

    <Fact>
    Public Sub CrearEditarYBorrarEnsayos()
        ' Colegio's database already holds SIMCE ensayo 1 and PSU ensayo 1, which the lists below
        ' show as SIMCE Len and PSU Mat.
        Dim r = PruebasTests.Colegio("t_i7_ensayos")
        ' Rel 4 ties subject 2 to grade 12.
        BaseDatos.Ejecutar(r, "INSERT INTO RelAsigGrad(IdRel,IdAsignatura,IdGrado) VALUES (4,2,12);")
        Dim simce, psu, repetido As Integer, lb As New ListBox, lista, listaPsu, asig, asigPsu As DataTable
        Dim sinConv = Rels({2})
        sinConv.Columns.RemoveAt(0)
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Returns the new IdEnsayo. 240 and 290 are its cut-offs,
                                         ' later edited to 245 and 295.
                                         simce = ConexionDB.addEnsayosSinConv(r, "SIMCE 2", 240, 290, sinConv, "SIMCE")
                                         ' A name already in use returns -1 and writes nothing,
                                         ' with no message.
                                         repetido = ConexionDB.addEnsayosSinConv(r, "SIMCE 2", 1, 1, sinConv, "SIMCE")
                                         Dim asigs = Rels({2})
                                         asigs.Columns.RemoveAt(0)
                                         ' For PSU the stored links end up as rels 3 and 4 rather
                                         ' than the value 2 that was passed, and getAsig reports
                                         ' subject 2.
                                         psu = ConexionDB.addEnsayosSinConv(r, "PSU 2", 0, 0, asigs, "PSU")
                                         ' addEnsayos reads each ListBox item as a DataRowView, so
                                         ' the items are rows of a DataView and not plain values.
                                         For Each v As DataRowView In Rels({1}).DefaultView
                                             lb.Items.Add(v)
                                         Next
                                         ConexionDB.addEnsayos(r, "SIMCE 3", 230, 280, lb, "SIMCE", "")
                                         ConexionDB.updateEnsayos(r, "SIMCE Lenguaje", 245, 295, "SIMCE", simce)
                                         lista = ConexionDB.loadEnsayos(r, "SIMCE")
                                         listaPsu = ConexionDB.loadEnsayos(r, "PSU")
                                         asig = ConexionDB.getAsig(r, simce, "SIMCE")
                                         asigPsu = ConexionDB.getAsig(r, psu, "PSU")
                                         ' Deletes the fixture PSU ensayo 1 after listaPsu was
                                         ' loaded, so the loaded list still shows it.
                                         ConexionDB.delEnsayo(r, "PSU", 1)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal(-1, repetido)
        ' Sorted by name. Each row gives the id, name, grade, rel and the two cut-offs.
        Assert.Equal($"{simce + 1} SIMCE 3 Primero Básico 1 230 280|1 SIMCE Len Segundo Básico 2 250 300|{simce} SIMCE Lenguaje Segundo Básico 2 245 295", Filas(lista))
        Assert.Equal(psu & " PSU 2|1 PSU Mat", Filas(listaPsu))
        Assert.Equal("Lenguaje 1", Filas(asig))
        Assert.Equal("3|4", Filas(BaseDatos.Tabla(r, $"SELECT IdRel FROM DistEnsayosPSU WHERE IdEnsayo={psu} ORDER BY IdRel")))
        Assert.Equal("Matematica 2", Filas(asigPsu))
        Assert.Equal(0L, CLng(BaseDatos.Valor(r, "SELECT COUNT(*) FROM EnsayosPSU WHERE IdEnsayo=1")))
    End Sub
    <Fact>
    Public Sub ConversionEjesYLargoDeEnsayosPSUYPTU()
        Dim r = PruebasTests.Colegio("t_i7_conversion")
        BaseDatos.Ejecutar(r, "INSERT INTO AnnoPSU VALUES (1,2023,0,150,0),(1,2023,2,850,100),(1,2024,0,200,0);
            INSERT INTO AnnoPTU VALUES (1,2024,0,100,0),(1,2024,3,1000,100);
            INSERT INTO PruebasPSU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno,PregME) VALUES (1,'PSU full',1,1,'2024-01-01',1,2,60,100,2023,0),(2,'PSU mini',1,1,'2024-01-01',1,2,60,100,2023,1);
            INSERT INTO PruebasPTU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno,PregME) VALUES (1,'PTU 1',1,1,'2024-01-01',1,2,60,100,2024,3);
            INSERT INTO DistEjesPSU VALUES (1,1,1,1),(1,2,1,1);
            INSERT INTO EjesEnRel VALUES (2,3);
            INSERT INTO EjesPTU(IdEjes,Nombre,Visible,IdEnsayo) VALUES (7,'Algebra PTU',1,1);
            INSERT INTO DistEjesPTU VALUES (1,1,7,1),(1,2,7,1);
            INSERT INTO PreguntasBase(IdPregunta,Nombre,IdRel,NAlt) VALUES (1,'p1',3,5),(2,'p2',3,4);
            INSERT INTO PreguntaBaseEnTipo(IdPregunta,Curr,Diag,PME) VALUES (1,0,1,0),(2,0,1,0);
            INSERT INTO RelPreguntaDiag(IdPregunta,IdEje,IdArea,IdHabilidad,IdOAH,IndicadorOAH) VALUES (1,2,1,1,1,1),(2,2,1,1,1,1);")
        Dim p As New Estructuras.Prueba
        p = p.nueva("PTU 1", 1, 1, "PTU", 1, 2, 60, 100, 1, 0, 2024, False, 3)
        Dim anos, anosPtu, conv, convAno, convPtu, ejes, ejesPsu, grupos, gruposPtu, pruebas As DataTable, pregs As Integer, largo As Boolean(), multi As Boolean()
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Cells 0, 2 and 3 of each grid row are stored. The axis
                                         ' name comes from the existing row, as loadEjes shows.
                                         ConexionDB.updateEjes(r, 1, PruebasTests.Grilla({1, "", 2, 2}, {2, "", 2, 1}))
                                         anos = ConexionDB.loadAñoPSU(r, 1)
                                         anosPtu = ConexionDB.loadAñoPTU(r, 1)
                                         ' Passing PTU prueba p makes loadConvPSU read the PTU
                                         ' table for p's year, the same rows loadConvPTU returns.
                                         conv = ConexionDB.loadConvPSU(r, p)
                                         convAno = ConexionDB.loadConvPSU(r, 1, 2023)
                                         convPtu = ConexionDB.loadConvPTU(r, 1, 2024)
                                         ejes = ConexionDB.loadEjes(r, 1)
                                         ejesPsu = ConexionDB.loadEjesPSU(r, 1)
                                         grupos = ConexionDB.grupoEjesEnsayo(1, r)
                                         gruposPtu = ConexionDB.grupoEjesEnsayoPTU(1, r)
                                         pregs = ConexionDB.pregsConEjesEnsayo(1, 2, r)
                                         pruebas = ConexionDB.getPruebas(r, 1, "PSU")
                                         ' PSUEsPSU is true for prueba 1 and false for prueba 2,
                                         ' and those two differ only in PregME.
                                         largo = {ConexionDB.PSUEsPSU(r, 1), ConexionDB.PSUEsPSU(r, 2), ConexionDB.PTUEsPTU(r, 1)}
                                         multi = {ConexionDB.multiAsig(r, 1, "PSU"), ConexionDB.multiAsig(r, p), ConexionDB.multiAsig(r, 1, "Curr")}
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal(("2023|2024", "2024"), (Filas(anos), Filas(anosPtu)))
        Assert.Equal("0 100 0|3 1000 100", Filas(conv))
        Assert.Equal("0 150 0|2 850 100", Filas(convAno))
        Assert.Equal(Filas(conv), Filas(convPtu))
        Assert.Equal("1 Numeros 2 2|2 Numeros 2 1", Filas(ejes))
        Assert.Equal(Filas(ejes), Filas(ejesPsu))
        Assert.Equal("2 2 Numeros", Filas(grupos))
        Assert.Equal("7 2 Algebra PTU", Filas(gruposPtu))
        Assert.Equal(1, pregs)
        Assert.Equal("PSU full 1|PSU mini 2", Filas(pruebas))
        Assert.Equal({True, False, True}, largo)
        Assert.Equal({2, 3, 3}, {ConexionDB.CantidadPreguntasPruebaPSU(r, 2), ConexionDB.CantidadPreguntasPruebaPTU(r, 1), ConexionDB.CantidadPreguntasPruebaPTUSegunEnsayo(r, 1)})
        ' Each count equals the largest value in the second column of that year's table: 2 for PSU
        ' 2023, 0 for PSU 2024 and 3 for PTU 2024.
        Assert.Equal({2, 0, 3}, {ConexionDB.CantidadPreguntasEnsayoAnno(r, 2023, 1), ConexionDB.CantidadPreguntasEnsayoAnno(r, 2024, 1), ConexionDB.CantidadPreguntasEnsayoAnnoPTU(r, 2024, 1)})
        ' None is multi-subject yet, the Curr case included.
        Assert.Equal({False, False, False}, multi)
        ' an ensayo spanning two subjects is multi-subject
        BaseDatos.Ejecutar(r, "INSERT INTO DistEnsayosPSU VALUES (1,1); INSERT INTO DistEnsayosPTU(IdEnsayo,IdRel) VALUES (1,1),(1,3)")
        Assert.Equal({True, True}, {ConexionDB.multiAsig(r, 1, "PSU"), ConexionDB.multiAsig(r, p)})
    End Sub

    <Fact>
    Public Sub RelacionesYCortesDeUnSIMCE()
        Dim r = PruebasTests.Colegio("t_i7_simce")
        Dim rels As String, anterior As Integer, grados, niveles, cortes As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' idrel_ensayo returns the rels as a comma-separated
                                         ' string, which is passed unchanged to loadGradosSIMCE.
                                         rels = ConexionDB.idrel_ensayo(1, r)
                                         anterior = ConexionDB.idrel_anterior(1, 2, r)
                                         grados = ConexionDB.loadGradosSIMCE(r, rels)
                                         ' Both the levels and the cut-offs of SIMCE ensayo 1 read
                                         ' back as 250 and 300.
                                         niveles = ConexionDB.GetNivelesSIMCE(r, 1)
                                         cortes = ConexionDB.getCorteSIMCE(r, 1)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal(("2, 1", 1), (rels, anterior))
        Assert.Equal("Primero Básico Lenguaje 1 1|Segundo Básico Lenguaje 2 2", Filas(grados))
        Assert.Equal(("250 300", "250 300"), (Filas(niveles), Filas(cortes)))
    End Sub

    <Fact>
    Public Sub CortesPMEYPreguntasDeUnaPrueba()
        Dim r = PruebasTests.Colegio("t_i7_pme")
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasPME(IdPrueba,Nombre,IdEnsayo,IdRel,Fecha) VALUES (3,'PME',1,2,'2024-01-01');
            INSERT INTO PregAbtasCurr(IdPrueba,Pregunta) VALUES (3,5);")
        Dim config As DataTable, corte, idrel As Integer, ensayo As String, abiertas(1) As Boolean
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Saves three cut-offs for ensayo 1. getCortePME with
                                         ' corte2 then returns the second one, 60.
                                         ConexionDB.GuardaConfigPME(r, 1, 40, 60, 80)
                                         config = ConexionDB.cargarconfiguracionPME(r)
                                         corte = ConexionDB.getCortePME(r, 1, "corte2")
                                         ' Takes the prueba id as a string and returns its
                                         ' IdEnsayo as a string.
                                         ensayo = ConexionDB.GetIdEnsayoPME(r, "3")
                                         ' The rel comes from PruebasPME.IdRel of prueba 3.
                                         idrel = ConexionDB.idrel_prueba(3, "PME", r)
                                         ' Open questions are looked up in PregAbtasCurr by prueba
                                         ' and number. Question 5 is listed for prueba 3, and
                                         ' question 4 is not.
                                         abiertas = {ConexionDB.esPreguntaAbierta("Curr", "5", "3", r), ConexionDB.esPreguntaAbierta("Curr", "4", "3", r)}
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal("1 PME 1 40 60 80", Filas(config))
        Assert.Equal((60, "1", 2), (corte, ensayo, idrel))
        Assert.Equal({True, False}, abiertas)
    End Sub
End Class
