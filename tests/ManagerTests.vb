''' <summary>
''' Manager login, per-client routing and teacher access. Rows of main_db: manager 42 with its own client 45 and
''' the institutions 43 and 44 (galrilor_db43/44, users galrilor_user43/44), teachers 4201-4203.
''' </summary>
Public Class ManagerTests
    Private Const Master As String = "Server=db.example;Database=main_db;Uid=app_user;Pwd='<password>';"

    Private Shared Sub Limpiar()
        BaseDatos.Nueva("main_db", "master.sql")
    End Sub

    ''' <summary>The manager 42 (rut 333333333) and its clients; each institution's database holds the manager and one teacher.</summary>
    Private Shared Sub Alcaldia()
        ' Starts from a fresh main_db before adding the manager, its clients and the teachers
        ' linked to them.
        Limpiar()
        BaseDatos.Ejecutar(Master, "INSERT INTO Manager(IdManager, Rut, Correo, Nombre, Pass) VALUES (42, '333333333', 'm42@x.cl', 'Alcaldía 42', 'm42'); " &
            "INSERT INTO Clientes(IdCliente, Nombre, Pass) VALUES (43, 'Escuela 43', 'c43'), (44, 'Liceo 44', 'c44'), (45, 'Comuna 45', 'c45'); " &
            "INSERT INTO RelManagerCliente VALUES (42, 45); INSERT INTO RelManSubCliente VALUES (42, 43), (42, 44); " &
            "INSERT INTO Profesores(IdProfesor, Rut, Pass) VALUES (4201, '333333333', 'm42'), (4202, '444444444', 'p'), (4203, '555555555', 'p'); " &
            "INSERT INTO RelProfClien VALUES (4201, 43), (4202, 43), (4203, 44), (4201, 45), (4202, 45)")
        ' Each institution gets its own database, a database user granted on it, and rows for the
        ' manager's RUT as admin, one other teacher and three students.
        For Each n In {43, 44}
            BaseDatos.Nueva("galrilor_db" & n)
            BaseDatos.Ejecutar(BaseDatos.Sys, "CREATE OR REPLACE USER 'galrilor_user" & n & "'@'127.0.0.1' IDENTIFIED BY 'c" & n & "'; " &
                "GRANT ALL ON galrilor_db" & n & ".* TO 'galrilor_user" & n & "'@'127.0.0.1'")
            ' The second teacher's RUT repeats n + 1 four times and ends in 3: for 43 that is
            ' "444444443".
            BaseDatos.Ejecutar(BaseDatos.Sys & "Database=galrilor_db" & n & ";", "INSERT INTO Profesores(Nombre, Rut, Pass, Admin) VALUES ('Alcalde', '333333333', 'm42', 1), ('Profe " & n & "', '" & (n + 1) & (n + 1) & (n + 1) & (n + 1) & "3', 'p', 0); " &
                "INSERT INTO Alumnos(Rut, Nombre) VALUES ('1', 'A'), ('2', 'B'), ('3', 'C')")
        Next
    End Sub

    <Fact>
    Public Sub LoginDeManagerYConexionPorCliente()
        Alcaldia()
        Assert.Equal("Alcaldía 42", ConexionDB.checkManager(Master, "m42@x.cl", "m42").Rows.Cast(Of DataRow).Single()("Nombre"))
        Assert.Empty(ConexionDB.checkManager(Master, "m42@x.cl", "mala").Rows)
        ' ManIns returns only the client in RelManagerCliente, 45, not the sub-clients 43 and 44.
        Assert.Equal(45L, ConexionDB.ManIns(Master, 42).Rows.Cast(Of DataRow).Single()("IdCliente"))
        Dim conx = ConexionDB.ObtenerConexionBDCliente(43)
        Assert.Equal("galrilor_db43", BaseDatos.Valor(conx, "SELECT DATABASE()"))
        ' The counts come from the rows seeded in that institution: two teachers and three
        ' students.
        Assert.Equal({2, 1, 3}, {ConexionDB.nProfes(conx), ConexionDB.nUsuarios(conx), ConexionDB.nAlumnos(conx)})
        Assert.Contains("Database=TalnevioDB8;", ConexionDB.ObtenerConexionBDCliente(1))
        ' The order of the institutions is not fixed, so both lists are sorted before comparing.
        Assert.Equal({"Escuela 43 43", "Liceo 44 44"}, ConexionDB.InstitucionesDeAlcalde(42).AsEnumerable().Select(Function(r) r("nombre") & " " & r("IdCliente")).OrderBy(Function(s) s))
        Assert.Equal({43L, 44L}, ConexionDB.InstitucionesDeAlcalde2(42).AsEnumerable().Select(Function(r) CLng(r("cliente"))).OrderBy(Function(i) i))
        ' Institution 43 maps to the manager's own client 45, client 45 to manager 42, and manager
        ' 42 back to 45.
        Assert.Equal({45L, 42L, 45L}, {ConexionDB.getIdBDAlcalde(43), ConexionDB.getIdmanager(45), ConexionDB.getIdBDAlcaldeAL(42)})
        Assert.Equal("Escuela 43", ConexionDB.NombreCliente("43"))
    End Sub

    <Fact>
    Public Sub ContrasenaDelManagerYPermisosDeProfesores()
        Alcaldia()
        ' The manager's new password is written to main_db and to the row with the manager's RUT
        ' in each institution's database.
        Assert.Equal({"Éxito: Contraseña actualizada."}, Dialogos.Cerrar(Sub() ConexionDB.updatePassALCALDE("42", "", "m42@x.cl", "nueva", Master)))
        Assert.Equal("nueva", BaseDatos.Valor(Master, "SELECT Pass FROM Manager WHERE IdManager = 42"))
        For Each n In {43, 44}
            Assert.Equal("nueva", BaseDatos.Valor(BaseDatos.Sys & "Database=galrilor_db" & n & ";", "SELECT Pass FROM Profesores WHERE Rut = '333333333'"))
        Next
        ' The given RUT is left out, so only the institution's other teacher is returned.
        Assert.Equal("Profe 43", ConexionDB.ProfesEnCliente(ConexionDB.ObtenerConexionBDCliente(43), "333333333").Rows.Cast(Of DataRow).Single()("Nombre"))
        ' 4203 is the only teacher of the manager's institutions not linked to client 45.
        Assert.Equal("555555555", ConexionDB.profesDelAlcalde(45, 42).Rows.Cast(Of DataRow).Single()("Rut"))
        ' Of the teachers linked to 45, the one with the manager's own RUT is left out, leaving
        ' 444444444.
        Assert.Equal("444444444", ConexionDB.ProfesConAccesoABD(45, 42).Rows.Cast(Of DataRow).Single()("Rut"))
        Assert.Equal("333333333", ConexionDB.RutDeAlcalde("m42@x.cl"))
        Assert.Equal("4203", ConexionDB.ObtenerIDProfesor("555555555"))
        Assert.True(ConexionDB.AgregarPermiso("555555555", 45))
        Assert.Equal({"444444444", "555555555"}, ConexionDB.ProfesConAccesoABD(45, 42).AsEnumerable().Select(Function(r) CStr(r("Rut"))).OrderBy(Function(s) s))
        Assert.True(ConexionDB.BorrarPermiso("444444444", 45))
        ' After adding 4203 and removing 4202, client 45 keeps 4201 and 4203.
        Assert.Equal("4201 4203", String.Join(" ", BaseDatos.Tabla(Master, "SELECT IdProfesor FROM RelProfClien WHERE IdCliente = 45 ORDER BY IdProfesor").AsEnumerable().Select(Function(r) r(0))))
    End Sub

    <Fact>
    Public Sub ClienteOManagerInexistente()
        Limpiar()
        Dim conx As String = Nothing
        ' With no client rows the lookup shows one message and returns an empty string.
        Assert.Single(Dialogos.Cerrar(Sub() conx = ConexionDB.ObtenerConexionBDCliente(43)))
        Assert.Equal("", conx)
        Assert.Equal(0L, ConexionDB.getIdBDAlcalde(43))
        Assert.Single(Dialogos.Cerrar(Sub() ConexionDB.updatePassALCALDE("42", "", "m42@x.cl", "nueva", Master)))
        Dim ok As Boolean = True
        ' With no teacher for that RUT, AgregarPermiso shows two messages and returns False.
        Assert.Equal(2, Dialogos.Cerrar(Sub() ok = ConexionDB.AgregarPermiso("555555555", 45)).Count)
        Assert.False(ok)
    End Sub
End Class
