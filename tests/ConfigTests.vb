''' <summary>School settings in Config and the Jaldavia module flag of the master database.</summary>
Public Class ConfigTests
    ''' <summary>
    ''' Points at main_db, which the Jaldavia test recreates from master.sql. The module flag is
    ''' read there, not in the school database.
    ''' </summary>
    Private Const Master As String = BaseDatos.Sys & "Database=main_db;"

    <Fact>
    Public Sub ConfiguracionDelColegioSeGuardaYSeLee()
        Dim cn = BaseDatos.Nueva("t_i5_config")
        Dim conf, conf2 As DataTable, ext As String
        ' Every call runs inside one Cerrar. The empty result shows that none of them produced a
        ' message, unlike GuardarConfiguracionJaldavia below, which reports success.
        Assert.Empty(Dialogos.Cerrar(
            Sub()
                ConexionDB.updateClasif(cn, True, 4.5D, 5.5D)
                ConexionDB.updateNivelesCurr(cn, "Bajo", "Medio", "Alto", "Superior", 40, 60, 80, 4)
                ConexionDB.updateNivelesSIMCE(cn, "Insuficiente", "Elemental", "Adecuado")
                ConexionDB.guardaLogo(cn, {1, 2, 3}, ".png")
                conf = ConexionDB.getConfig(cn)
                ' conf is read before borraLogo, so it still holds the logo. borraLogo hands back
                ' the extension of the logo it removes.
                ext = ConexionDB.borraLogo(cn)
                conf2 = ConexionDB.getConfig(cn, 7)
            End Sub))
        Dim r = conf.Rows.Cast(Of DataRow).Single()
        Assert.Equal("True|4.50|5.50|Bajo|Medio|Alto|Superior|40|60|80|4|Insuficiente|Elemental|Adecuado|.png",
                     String.Join("|", CBool(r("ClasActivo")), r("C1Clas"), r("C2Clas"), r("NivC1"), r("NivC2"), r("NivC3"), r("NivC4"),
                                 r("C1NivC"), r("C2NivC"), r("C3NivC"), r("NivC"), r("NivS1"), r("NivS2"), r("NivS3"), r("Ext")))
        Assert.Equal(New Byte() {1, 2, 3}, CType(r("Logo"), Byte()))
        Assert.Equal(".png", ext)
        Dim r2 = conf2.Rows.Cast(Of DataRow).Single()
        ' After the logo is removed, Logo and Ext are null, while the level names saved earlier
        ' survive.
        Assert.True(IsDBNull(r2("Logo")) AndAlso IsDBNull(r2("Ext")))
        Assert.Equal("Bajo", r2("NivC1"))
    End Sub

    <Fact>
    Public Sub CortesJaldaviaSeGuardanYElModuloSeLeeDeLaMaestra()
        Dim cn = BaseDatos.Nueva("t_i5_jaldavia")
        BaseDatos.Nueva("main_db", "master.sql")
        ' One client has the flag on and one has it off. Their ids are read back by name because
        ' the table assigns them.
        BaseDatos.Ejecutar(Master, "INSERT INTO Clientes(Nombre, JaldaviaEduca) VALUES ('t_i5_activo', 1), ('t_i5_inactivo', 0)")
        Dim activo = CInt(BaseDatos.Valor(Master, "SELECT IdCliente FROM Clientes WHERE Nombre = 't_i5_activo'"))
        Dim inactivo = CInt(BaseDatos.Valor(Master, "SELECT IdCliente FROM Clientes WHERE Nombre = 't_i5_inactivo'"))
        Dim conf As DataTable
        Dim vistos = Dialogos.Cerrar(
            Sub()
                ConexionDB.GuardarConfiguracionJaldavia(cn, 30, 50, 70, "a", "b", "c", "d", "e", "f", "g", "h")
                conf = ConexionDB.LoadConfigJaldavia(cn)
                Assert.True(ConexionDB.ActivoModuloJaldaviaEduca(activo))
                Assert.False(ConexionDB.ActivoModuloJaldaviaEduca(inactivo))
                ' An id with no client row counts as inactive.
                Assert.False(ConexionDB.ActivoModuloJaldaviaEduca(-5))
            End Sub)
        Assert.Equal({"Exito: Cambios guardados exitosamente"}, vistos)
        Dim r = conf.Rows.Cast(Of DataRow).Single()
        ' Corte1-3 and Texto1-8 read back in the order they were passed.
        Assert.Equal("30|50|70|a|b|c|d|e|f|g|h", String.Join("|", Enumerable.Range(1, 3).Select(Function(i) r("Corte" & i)).Concat(Enumerable.Range(1, 8).Select(Function(i) r("Texto" & i)))))
    End Sub
End Class
