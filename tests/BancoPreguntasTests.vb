''' <summary>The question bank: counts before building a test, bank tests, measured difficulty and question classification.</summary>
Public Class BancoPreguntasTests
    ''' <summary>
    ''' Joins fields with spaces and rows with "|", so a whole table can be compared as one string.
    ''' </summary>
    Private Shared Function Filas(t As DataTable) As String
        Return String.Join("|", t.AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray)))
    End Function

    ''' <summary>Two bank questions of relation 2 used by a bank Curr test 7 (model 5) that one student answered.</summary>
    Private Shared Function Banco(nombre As String) As String
        ' Bank question 1 has five alternatives and is not diagnostic. Question 2 is diagnostic,
        ' has four alternatives, belongs to group 4 and to unit 3. Form 1 of model 5 lists
        ' question 2's alternatives as 2,1,3,4,5. Test 7 appears twice in PruebaOnline, and its
        ' key is a then b, answered by three students.
        Dim r = PruebasTests.Colegio(nombre)
        BaseDatos.Ejecutar(r, "INSERT INTO PreguntasBase(IdPregunta,Nombre,IdRel,IdEje,IdSubeje,IdHabilidad,NAlt,Diag) VALUES (1,'Sumar',2,1,1,1,5,0),(2,'Restar',2,1,1,1,4,1);
            INSERT INTO PreguntaBaseEnTipo(IdPregunta,Curr,Diag,PME) VALUES (1,1,0,0),(2,1,1,0);
            INSERT INTO RelPreguntaCurr(IdPregunta,IdUnidad,IdOAE,IdIndicador,IdHabilidad,IdOAH,IndicadorOAH) VALUES (1,1,1,1,1,1,1),(2,3,1,1,1,1,1);
            INSERT INTO Grupos(IdGrupo,Nombre) VALUES (4,'Calculo');
            INSERT INTO EjesEnRel VALUES (2,2);
            INSERT INTO HabsEnRel VALUES (1,2);
            INSERT INTO PreguntaEnGrupo(IdGrupo,IdPregunta) VALUES (4,2);
            INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,Fecha,PregC,Formas,BasePreg) VALUES (7,'Desde banco',2,'2024-01-01',2,1,1);
            INSERT INTO UnidadesPruebasCurr VALUES (7,1);
            INSERT INTO PruebaOnline(IdPrueba,TipoPrueba) VALUES (7,'Curr'),(7,'Curr');
            INSERT INTO PruebasCurrBase(IdPruebaBase,Nombre,IdProfesor,IdRel,Fecha,PregC,PregA,Formas) VALUES (5,'Modelo',1,2,'2024-01-01',2,0,1);
            INSERT INTO PruebaCurrDesdeBase(IdPrueba,IdPruebaBase) VALUES (7,5);
            INSERT INTO DistribucionPruebaCurr(IdPruebaBase,Pregunta,IdPregunta) VALUES (5,1,1),(5,2,2);
            INSERT INTO FormasPruebaCurr(IdPruebaBase,Forma,Pregunta,A,B,C,D,E) VALUES (5,1,2,2,1,3,4,5);
            INSERT INTO RespuestasCurr(IdPrueba,Forma,Pregunta,A,B) VALUES (7,1,1,1,0),(7,1,2,0,1);
            INSERT INTO Alumnos(IdAlumno,Rut,Nombre) VALUES (1,'124','Luis'),(2,'132','Eva'),(3,'140','Ana');
            INSERT INTO ResultadosCurr(IdPrueba,IdAlumno,Forma,Respuesta,B,M,O,Nota,Fecha) VALUES (7,1,1,'ab',0,0,0,1,NOW()),(7,2,1,'bo',0,0,0,1,NOW()),(7,3,1,'co',0,0,0,1,NOW());")
        Return r
    End Function

    <Fact>
    Public Sub ContarYConsultarElBancoDePreguntas()
        Dim r = Banco("t_i7_banco")
        Dim unidades As New DataTable
        unidades.Columns.Add("Unidad")
        unidades.Rows.Add(1)
        Dim p As New Estructuras.Prueba
        ' The object must stand for test 7, because GetIDPruebaBase returns that test's model, 5.
        p = p.nueva("Desde banco", 7, 2, "Curr", 1, 2, 60, 100, 1, 0, 2024, False, 2)
        Dim cuentas As Integer(), nombre As String, diag As Boolean, base, preg, ejes, habs, unid, pregsBase As DataTable, grupo As Long, orden As String(), modelo As Integer
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Expected counts are {1, 1, 1, 1, 2, 0, 0}. Only
                                         ' question 1 is in unit 1, only question 2 is diagnostic,
                                         ' and test 7's two PruebaOnline rows count as 2. The
                                         ' cloned tables keep the columns but no rows.
                                         cuentas = {ConexionDB.nPregsPrueba(False, 2, 5, "Curr", r, unidades), ConexionDB.nPregsPrueba(True, 2, 4, "Diag", r),
                                                    ConexionDB.nPruebas(2, "Curr", r), ConexionDB.nPruebas(2, "Curr", r, unidades), ConexionDB.totalPruebasOnline(7, "Curr", r),
                                                    ConexionDB.nPregsPrueba(False, 2, 5, "Curr", r, unidades.Clone()), ConexionDB.nPruebas(2, "Curr", r, unidades.Clone())}
                                         unid = ConexionDB.unidadesPruebaCurr(7, r)
                                         nombre = ConexionDB.nombre_pregunta(2, r)
                                         diag = ConexionDB.diag_pregunta(2, r)
                                         base = p.preguntasBase(r)
                                         grupo = ConexionDB.getGrupo(r, 2)
                                         ' Form 1 stores 2,1,3,4,5 for question 2, which comes
                                         ' back as the letters b, a, c, d, e.
                                         orden = ConexionDB.getOrdenAlt(r, 7, "Curr", 2, 1)
                                         preg = ConexionDB.loadPreg(r)
                                         ejes = ConexionDB.loadEjesAux(r, 2)
                                         habs = ConexionDB.loadHabsAux(r, 2)
                                         modelo = p.GetIDPruebaBase(r)
                                         ' Only the first of the four Long arrays holds an Id
                                         ' (model 5). Its two distribution rows give questions 1
                                         ' and 2.
                                         pregsBase = ConexionDB.getPregsBase(r, {New Long() {5}, New Long() {}, New Long() {}, New Long() {}})
                                         ' Recomputes the measured difficulty into DificultadM,
                                         ' checked after the block.
                                         ConexionDB.updateDifPreg(r, p, Nothing)
                                     End Sub)
        ' No call inside the block may show a dialog.
        Assert.Empty(vistos)
        ' an empty list of units counts nothing
        Assert.Equal({1, 1, 1, 1, 2, 0, 0}, cuentas)
        Assert.Equal("1", Filas(unid))
        Assert.Equal(("Restar", True, 4L, 5), (nombre, diag, grupo, modelo))
        Assert.Equal("1 1 0 0.00|2 2 0 0.00", Filas(base))
        Assert.Equal({"b", "a", "c", "d", "e"}, orden)
        Assert.Equal("1 Sumar 2 1 1 1 1|2 Restar 2 1 1 1 1", Filas(preg))
        Assert.Equal(("Numeros 2", "Transversal 1"), (Filas(ejes), Filas(habs)))
        Assert.Equal("1|2", Filas(pregsBase))
        Assert.Equal("2.33|5.00", Filas(BaseDatos.Tabla(r, "SELECT DificultadM FROM PreguntasBase ORDER BY IdPregunta")))
    End Sub

    <Fact>
    Public Sub ClasificarPreguntasDelBanco()
        Dim r = PruebasTests.Colegio("t_i7_clasificar")
        ' Question 3 starts with only a name and relation. Unit 6 is the target of the later Curr
        ' update.
        BaseDatos.Ejecutar(r, "INSERT INTO PreguntasBase(IdPregunta,Nombre,IdRel) VALUES (3,'Leer',2);
            INSERT INTO Unidades(IdUnidad,IdRel,Nombre) VALUES (6,2,'Poesia');")
        Dim ok As Boolean(), tipos As Boolean(), curr, diag, pme As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Each save reports success. The Update calls take their
                                         ' Ids as strings.
                                         ok = {ConexionDB.GuardarPreguntaBaseEnTipo(r, 3, 1, 0, 1), ConexionDB.GuardarRelPregCurr(r, 3, 1, 1, 1, 1, 1, 1),
                                               ConexionDB.GuardarRelPregPME(r, 3, 2, 2, 1), ConexionDB.UpdateRelPregCurr(r, "3", "6", "1", "1", "1", "1", "1"),
                                               ConexionDB.UpdateRelPregDiag(r, "3", "2", "1", "1", "1", "1"), ConexionDB.UpdateRelPregPME(r, "3", "2", "1", "1"),
                                               ConexionDB.UpdatePregEnTipo(r, "3", 1, 1, 0)}
                                         ' UpdatePregEnTipo(3, 1, 1, 0) ran after
                                         ' GuardarPreguntaBaseEnTipo(3, 1, 0, 1). The flags read
                                         ' here are those of the update: Curr and Diag set, PME
                                         ' not.
                                         tipos = {ConexionDB.PreguntaesTipo(3, "Curr", r), ConexionDB.PreguntaesTipo(3, "Diag", r), ConexionDB.PreguntaesTipo(3, "PME", r)}
                                         curr = ConexionDB.CargaDatosTipoCurr(3, r)
                                         diag = ConexionDB.CargaDatosTipoDiag(3, r)
                                         pme = ConexionDB.CargaDatosTipoPME(3, r)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.True(ok.All(Function(b) b))
        Assert.Equal({True, True, False}, tipos)
        ' Unit 6 from UpdateRelPregCurr has replaced unit 1, which was saved first.
        Assert.Equal("6 Poesia", String.Join(" ", curr.Rows(0).ItemArray.Take(2)))
        Assert.Equal("2 Numeros 1 Transversal", String.Join(" ", diag.Rows(0).ItemArray.Take(4)))
        Assert.Equal("2 Numeros 1 Transversal 1 Transversal", Filas(pme))
        ' Question 4 has no bank row here, yet saving its Diag classification still returns True.
        Assert.True(ConexionDB.GuardarRelPregDiag(r, 4, 2, 2, 1, 1, 1))
    End Sub
End Class
