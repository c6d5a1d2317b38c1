Imports System.IO
Imports System.Text.RegularExpressions

Public Class BaseDeDatosTests
    Private Const RutaTalnevio As String = BaseDatos.Sys & "Database=TalnevioDB8;"
    Private Const RutaAusente As String = BaseDatos.Sys & "Database=no_existe_db;"

    <Fact>
    Public Sub CrearDBImportaElVolcadoConTodasLasTablas()
        ' Without the drop, crearDB would meet an existing TalnevioDB8, and the test would not see
        ' it build the database from the dump.
        BaseDatos.Ejecutar(BaseDatos.Sys, "DROP DATABASE IF EXISTS TalnevioDB8")
        Dim volcado = BaseDatos.Archivo("school.sql")
        Dim ok As Boolean
        Assert.Empty(Dialogos.Cerrar(Sub() ok = ConexionDB.crearDB(RutaTalnevio, BaseDatos.Sys, volcado)))
        Assert.True(ok)
        ' Counting "CREATE TABLE" in the dump, ignoring case, gives the number of tables the new
        ' schema must hold.
        Dim esperadas = Regex.Matches(File.ReadAllText(volcado), "CREATE TABLE", RegexOptions.IgnoreCase).Count
        ' The schema name is matched in lower case in information_schema.
        Assert.Equal(CLng(esperadas), CLng(BaseDatos.Valor(BaseDatos.Sys, "SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = 'talneviodb8'")))
        Assert.Equal(1L, CLng(BaseDatos.Valor(RutaTalnevio, "SELECT COUNT(*) FROM Config")))
    End Sub

    <Fact>
    Public Sub CheckDatabaseExistsDistingueBasePresenteYAusente()
        BaseDatos.Nueva("TalnevioDB8")
        Assert.Equal(1, ConexionDB.CheckDatabaseExists(RutaTalnevio))
        Assert.Equal(1, ConexionDB.CheckDatabaseExists2(BaseDatos.Sys, RutaTalnevio))
        Dim r As Integer
        ' For a missing database, CheckDatabaseExists returns 2 with one connection-error message,
        ' while CheckDatabaseExists2 returns 0 with no message.
        Assert.Equal({"Error de conexión: No se pudo establecer la conexión con el servidor"}, Dialogos.Cerrar(Sub() r = ConexionDB.CheckDatabaseExists(RutaAusente)))
        Assert.Equal(2, r)
        Assert.Empty(Dialogos.Cerrar(Sub() r = ConexionDB.CheckDatabaseExists2(BaseDatos.Sys, RutaAusente)))
        Assert.Equal(0, r)
    End Sub

    <Fact>
    Public Sub CrearDBConServidorErradoDevuelveFalse()
        Dim ok As Boolean = True
        ' With a wrong password, crearDB returns False after exactly one message.
        Dim vistos = Dialogos.Cerrar(Sub() ok = ConexionDB.crearDB(RutaTalnevio, "Server=127.0.0.1;Uid=admin;Pwd=mala;", BaseDatos.Archivo("school.sql")))
        Assert.False(ok)
        Assert.Single(vistos)
    End Sub
End Class
