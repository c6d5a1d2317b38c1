''' <summary>Login queue, login modes and teacher passwords. Rows of main_db: clients 41 and 46, manager 41, teachers 4101-4102.</summary>
Public Class LoginTests
    Private Const Master As String = "Server=db.example;Database=main_db;Uid=app_user;Pwd='<password>';"

    ''' <summary>
    ''' Rebuilds main_db from master.sql, so every test starts from the same rows.
    ''' </summary>
    Private Shared Sub Limpiar()
        BaseDatos.Nueva("main_db", "master.sql")
    End Sub

    ''' <summary>
    ''' Client 41 and 46 each allow one user, master teacher 4101 is linked to both, and the school
    ''' database gets teachers 1 and 2, the first with 4101's RUT and password; returns the school
    ''' connection.
    ''' </summary>
    Private Shared Function Colegio() As String
        Limpiar()
        BaseDatos.Ejecutar(Master, "INSERT INTO Clientes(IdCliente, Nombre, Pass, MaxUser) VALUES (41, 'Colegio 41', 'c41', 1), (46, 'Alfa 46', 'c46', 1); " &
            "INSERT INTO Profesores(IdProfesor, Rut, Correo, Pass) VALUES (4101, '111111111', 'p4101@x.cl', 'p1'); INSERT INTO RelProfClien VALUES (4101, 41), (4101, 46)")
        Dim rutacn = BaseDatos.Nueva("t_i4_login")
        BaseDatos.Ejecutar(rutacn, "INSERT INTO Profesores(IdProfesor, Nombre, Rut, Pass, Admin) VALUES (1, 'Ana', '111111111', 'p1', 0), (2, 'Beto', '222222222', 'p2', 0)")
        Return rutacn
    End Function

    ''' <summary>
    ''' The queue of client 41 as "id:cola" pairs ordered by teacher id, e.g. "4101:0 4102:1".
    ''' </summary>
    Private Shared Function Cola() As String
        Return String.Join(" ", BaseDatos.Tabla(Master, "SELECT IdProfesor, Cola FROM Conteo WHERE IdCliente = 41 ORDER BY IdProfesor").
            AsEnumerable().Select(Function(r) r(0) & ":" & r(1)))
    End Function

    <Fact>
    Public Sub TryLoginYDelLoginLlevanLaColaDelCliente()
        Limpiar()
        ' Only client 41 with one seat, and no teacher or Conteo rows.
        BaseDatos.Ejecutar(Master, "INSERT INTO Clientes(IdCliente, Nombre, MaxUser) VALUES (41, 'Colegio 41', 1)")
        Dim uss() As Integer = Nothing
        ' First login of the client: Conteo has no rows for it yet, and the one seat is free.
        Assert.Empty(Dialogos.Cerrar(Sub() uss = ConexionDB.tryLogin(Master, 4101, 41, True, 0)))
        ' The five-element result of a login that takes the free seat.
        Assert.Equal({0, 0, 1, 1, 0}, uss)
        ' At MaxUser a new login gets no free slot and waits at Cola 1.
        Assert.Empty(Dialogos.Cerrar(Sub() uss = ConexionDB.tryLogin(Master, 4102, 41, True, 0)))
        ' The second login finds the only seat taken: its result differs from the first in
        ' elements 1, 2 and 4, and Conteo gives it Cola 1.
        Assert.Equal({0, 1, 0, 1, -1}, uss)
        Assert.Equal("4101:0 4102:1", Cola())
        ' Still no seat: the waiting login stays first in the queue.
        uss = ConexionDB.tryLogin(Master, 4102, 41, False, 1)
        Assert.Equal({1, 1, 0, 1, 0}, uss)
        ' Removing 4101's login frees the seat, so the retry gets the same result as a first login
        ' and the queue keeps only 4102 at 0.
        ConexionDB.delLogin(Master, 4101)
        uss = ConexionDB.tryLogin(Master, 4102, 41, False, 1)
        Assert.Equal({0, 0, 1, 1, 0}, uss)
        Assert.Equal("4102:0", Cola())
    End Sub

    <Fact>
    Public Sub CheckLoginPorModoCheckLogin2YCargarClientes()
        Dim escuela = Colegio()
        BaseDatos.Ejecutar(Master, "INSERT INTO Manager(IdManager, Rut, Correo, Pass) VALUES (41, '222222222', 'm41@x.cl', 'm'); " &
            "INSERT INTO RelManagerCliente VALUES (41, 41); INSERT INTO RelManSubCliente VALUES (41, 46)")
        ' In this mode the user is a client id checked against the client's password.
        Dim dt = ConexionDB.checkLogin(Master, "41", "c41", "Administrador")
        Assert.Equal("Colegio 41", dt.Rows.Cast(Of DataRow).Single()("Nombre"))
        Assert.Empty(ConexionDB.checkLogin(Master, "41", "mala", "Administrador").Rows)
        ' Interno mode finds the teacher in the school database by RUT alone.
        dt = ConexionDB.checkLogin(escuela, "111111111", tipo:="Interno")
        Assert.Equal("Ana", dt.Rows.Cast(Of DataRow).Single()("Nombre"))
        ' With an email the teacher gets every linked client, ordered by name, so 46 precedes 41.
        dt = ConexionDB.checkLogin(Master, "p4101@x.cl", "p1")
        Assert.Equal({"Alfa 46", "Colegio 41"}, dt.AsEnumerable().Select(Function(r) CStr(r("Nombre"))))
        Assert.Empty(ConexionDB.checkLogin(Master, "p4101@x.cl", "mala").Rows)
        ' checkLogin2 checks RUT and password in the school database; the id comes back as a Long.
        Assert.Equal(1L, ConexionDB.checkLogin2(escuela, "111111111", "p1").Rows.Cast(Of DataRow).Single()("IdProfesor"))
        Assert.Empty(ConexionDB.checkLogin2(escuela, "111111111", "mala").Rows)
        dt = ConexionDB.CargarClientes(Master, "41")
        ' Both the manager's own client and its sub-client come back, 46 first, each with the
        ' manager's RUT.
        Assert.Equal({"46 222222222", "41 222222222"}, dt.AsEnumerable().Select(Function(r) r("IdCliente") & " " & r("Rut")))
    End Sub

    <Fact>
    Public Sub ContrasenaYAdminDelProfesor()
        Dim escuela = Colegio()
        ' Column 2 holds the teacher id and column 3 the value to store.
        Dim dgv As New DataGridView With {.AllowUserToAddRows = False, .ColumnCount = 4}
        dgv.Rows.Add(Nothing, Nothing, 1, "n1")
        dgv.Rows.Add(Nothing, Nothing, 2, "n2")
        ' updatePass stores column 3 of each row as that teacher's password.
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.updatePass(escuela, dgv)))
        dgv.Rows.RemoveAt(1)
        dgv.Item(3, 0).Value = 1
        ' With row 2 removed, only teacher 1 is made admin from the value 1 in column 3; teacher 2
        ' keeps Admin 0.
        Assert.Empty(Dialogos.Cerrar(Sub() ConexionDB.updateAdmin(escuela, dgv)))
        Assert.Equal("1 n1 True 2 n2 False", String.Join(" ", BaseDatos.Tabla(escuela, "SELECT IdProfesor, Pass, Admin FROM Profesores ORDER BY IdProfesor").AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal({"Éxito: Contraseña actualizada."}, Dialogos.Cerrar(Sub() ConexionDB.updatePass(escuela, 2, "m2")))
        Assert.True(ConexionDB.checkPass(escuela, "m2", 2))
        Assert.False(ConexionDB.checkPass(escuela, "n2", 2))
        ' Given the master connection, teacher 1's new password also reaches master teacher 4101,
        ' who shares the RUT.
        Assert.Equal({"Éxito: Contraseña actualizada."}, Dialogos.Cerrar(Sub() ConexionDB.updatePass(escuela, 1, "maestra", Master)))
        Assert.Equal("maestra", BaseDatos.Valor(Master, "SELECT Pass FROM Profesores WHERE IdProfesor = 4101"))
        Assert.True(ConexionDB.checkPass(escuela, "maestra", 1, Master))
        Assert.False(ConexionDB.checkPass(escuela, "n1", 1, Master))
        Assert.True(ConexionDB.tryConn(Master))
        ' A database that does not exist makes tryConn return False rather than throw.
        Assert.False(ConexionDB.tryConn(BaseDatos.Sys & "Database=t_i4_no_existe;"))
        ' The email is looked up in the master database by RUT.
        Assert.Equal("p4101@x.cl", ConexionDB.getCorreo("111111111"))
    End Sub

    <Fact>
    Public Sub GetCorreoRechazaRutInvalido()
        Dim correo As String = Nothing
        ' This RUT differs from a valid one only in its last character; the call shows one error
        ' and returns an empty string.
        Assert.Equal({"Error: El rut indicado no es válido"}, Dialogos.Cerrar(Sub() correo = ConexionDB.getCorreo("111111112")))
        Assert.Equal("", correo)
    End Sub
End Class
