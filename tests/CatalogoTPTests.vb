''' <summary>
''' Issue 6, job 9: the technical-professional catalogue (sectors, specialties, mentions, modules, expected learnings,
''' criteria, TP objectives) and the TP tests of a module.
''' </summary>
Public Class CatalogoTPTests
    ''' <summary>
    ''' Joins the value in column c of every row with commas, so that a whole column is compared as
    ''' one string. c is a column index (0 by default) or a column name, and a table with no rows
    ''' gives an empty string.
    ''' </summary>
    Private Shared Function Col(dt As DataTable, Optional c As Object = 0) As String
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(f) f(c).ToString))
    End Function

    <Fact>
    Public Sub CatalogoTecnicoProfesional()
        ' Builds a fresh database named t_i6_tp. The returned r is passed to every ConexionDB call
        ' below.
        Dim r = BaseDatos.Nueva("t_i6_tp")
        ' Dialogos.Cerrar runs the block and returns the messages shown while it ran. The test
        ' requires that there are none.
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                Dim se = ConexionDB.InsertaSectorEconomico(r, "Industria")
                Dim esp = ConexionDB.InsertaEspecialidad(r, "Mecánica", se)
                Dim men = ConexionDB.InsertaMención(r, "Automotriz", esp)
                Dim md = ConexionDB.InsertaModulo(r, "Motores", 11, esp, men, 4)
                Dim ae = ConexionDB.InsertaAprendizajeEsperado(r, "AE1", "Diagnostica motores", md)
                Dim ce = ConexionDB.InsertaCriteriosEvaluación(r, "CE1", "Usa escáner", ae)
                Dim oa = ConexionDB.InsertaOATP(r, "OA1", "Repara", md, 2)
                ' Each Inserta call returns the new row's id. On the fresh database the first four
                ' tables give 1, and the expected learning, the criterion and the OA give 2.
                Assert.Equal({1, 1, 1, 1, 2, 2, 2}, {se, esp, men, md, ae, ce, oa})
                ' Each Valida call looks up a row by the fields it is given and returns that row's
                ' id, or 0 when nothing matches, as the unknown code OA9 shows.
                Assert.Equal({md, ae, ce, oa, 0}, {ConexionDB.ValidaModulo(r, "Motores", esp, men), ConexionDB.ValidaAprendizajeEsperado(r, "AE1", "Diagnostica motores", md),
                                                   ConexionDB.ValidaCriteriosEvaluación(r, "CE1", "Usa escáner", ae), ConexionDB.ValidarOATP(r, "OA1", md, 2), ConexionDB.ValidarOATP(r, "OA9", md, 2)})
                ' Column 1 of each loaded table holds the name, or the code in the AE, CE and OA
                ' lists. Each list returns exactly the one row inserted above.
                Assert.Equal({"Industria", "Mecánica", "Automotriz", "Motores", "AE1", "CE1", "OA1", "OA1", "AE1", "CE1"},
                             {Col(ConexionDB.loadSectorEconomico(r), 1), Col(ConexionDB.loadEspecialidad(r, se), 1), Col(ConexionDB.loadMencion(r, esp), 1), Col(ConexionDB.loadModulo(r, 11, esp, men), 1),
                              Col(ConexionDB.loadAE(r, md), 1), Col(ConexionDB.loadCE(r, ae), 1), Col(ConexionDB.loadOATP(r, 2, md), 1), Col(ConexionDB.loadOATPActivos(r, 2, md), 1),
                              Col(ConexionDB.loadAEACT(r, md), 1), Col(ConexionDB.loadCEACT(r, ae), 1)})
                Assert.Equal({True, True, True, True, True, True, True},
                             {ConexionDB.EditaSectorEconomico(r, "Industria 4.0", se), ConexionDB.EditaEspecialidad(r, "Mecánica automotriz", esp), ConexionDB.EditaMención(r, "Vehículos", men),
                              ConexionDB.EditaModulo(r, "Motores diésel", md), ConexionDB.EditaAprendizajeEsperado(r, "AE1", "Diagnostica", ae),
                              ConexionDB.EditaCriteriosEvaluación(r, "CE1", "Usa el escáner", ce), ConexionDB.EditaOATP(r, "OA1", "Repara motores", oa)})
                Assert.Equal({True, True, True, True, True, True, True},
                             {ConexionDB.ActivaSectorEconomico(r, False, se), ConexionDB.ActivaEspecialidad(r, False, esp), ConexionDB.ActivaMención(r, False, men),
                              ConexionDB.ActivaModulo(r, False, md), ConexionDB.ActivaAE(r, False, ae), ConexionDB.ActivaCE(r, False, ce), ConexionDB.ActivaOATP(r, False, oa)})
                ' After the deactivations, the sector, specialty, mention and module lists come
                ' back empty. loadOATPActivos and loadCEACT are still expected to return one row
                ' whose first column is 1.
                Assert.Equal({"", "", "", "", "1", "1"}, {Col(ConexionDB.loadSectorEconomico(r)), Col(ConexionDB.loadEspecialidad(r, se)), Col(ConexionDB.loadMencion(r, esp)),
                                                       Col(ConexionDB.loadModulo(r, 11, esp, men)), Col(ConexionDB.loadOATPActivos(r, 2, md)), Col(ConexionDB.loadCEACT(r, ae))})
                Assert.Equal({"Industria 4.0|False", "Mecánica automotriz|False", "Vehículos|False", "Motores diésel|False", "Diagnostica|False", "Usa el escáner|False", "Repara motores|False"},
                             {String.Join("|", ConexionDB.loadSectorEconomicoTodos(r).Rows(0).ItemArray.Skip(1)), String.Join("|", ConexionDB.loadEspecialidadTodas(r, se).Rows(0).ItemArray.Skip(1)),
                              String.Join("|", ConexionDB.loadMencionTodas(r, esp).Rows(0).ItemArray.Skip(1)), String.Join("|", ConexionDB.loadModuloTodas(r, 11, esp, men).Rows(0).ItemArray.Skip(1)),
                              String.Join("|", ConexionDB.loadAE(r, md).Rows(0).ItemArray.Skip(2)), String.Join("|", ConexionDB.loadCE(r, ae).Rows(0).ItemArray.Skip(2)),
                              String.Join("|", ConexionDB.loadOATP(r, 2, md).Rows(0).ItemArray.Skip(2))})
            End Sub))
    End Sub

    <Fact>
    Public Sub PruebaTPPrivadaSoloLaVeSuProfesor()
        Dim r = BaseDatos.Nueva("t_i6_tp")
        ' Seeds three tests: 1 is public and 2 is private, both for teacher 5 on module 3, and 3
        ' is public on module 4.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasTP (IdPrueba, Nombre, IDTP_Mod, IdProfesor, Fecha, Priv) VALUES (1,'Publica',3,5,'2024-03-01',0),(2,'Privada',3,5,'2024-04-01',1),(3,'Otro modulo',4,5,'2024-04-01',0)")
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ' With module 3 as the last argument, test 3 never appears and 2 is listed before
                ' 1. A second argument of 0 or 5 returns the private test 2, while 6 gets only
                ' test 1 unless the boolean is True.
                Assert.Equal({"2,1", "2,1", "1", "2,1"}, {Col(ConexionDB.loadPruebasTP(r, 0, False, 1, 3), "IdPrueba"), Col(ConexionDB.loadPruebasTP(r, 5, False, 1, 3), "IdPrueba"),
                                                        Col(ConexionDB.loadPruebasTP(r, 6, False, 1, 3), "IdPrueba"), Col(ConexionDB.loadPruebasTP(r, 6, True, 1, 3), "IdPrueba")})
            End Sub))
    End Sub
End Class
