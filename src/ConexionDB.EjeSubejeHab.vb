' Looks up a student's IdAlumno by rut and deletes a test's rows from a DetalleAlumno table picked
' by suffix. Each method opens its own connection from the given connection string and reports
' errors in a message box instead of throwing.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    Public Shared Function ObtenerIdAlumno(ByVal ruta As String, ByVal Rut As String) As String
        Dim sqlConn As New MySql.Data.MySqlClient.MySqlConnection
        Dim sqlComm As New MySql.Data.MySqlClient.MySqlCommand
        Dim sqlDa As New MySql.Data.MySqlClient.MySqlDataAdapter

        sqlConn.ConnectionString = ruta
        sqlComm.Connection = sqlConn
        sqlComm.CommandTimeout = 999999
        sqlComm.CommandText = "SELECT IdAlumno FROM Alumnos where rut = @RUT"
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@RUT", Rut)
        ' Stays empty when the query fails, so callers get "" rather than an exception.
        Dim id As String = ""
        Try
            sqlConn.Open()
            ' With no matching rut, ExecuteScalar yields Nothing and ToString throws, so the catch
            ' runs and "" is returned.
            id = sqlComm.ExecuteScalar.ToString
            sqlConn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener ID el alumno. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            sqlConn.Close()
        End Try

        Return id
    End Function

    Public Shared Sub eliminaaejesubejehab(ByVal ruta As String, ByVal ID As String, ByVal tipo As String)

        Dim sqlConn As New MySql.Data.MySqlClient.MySqlConnection
        Dim sqlComm As New MySql.Data.MySqlClient.MySqlCommand
        Dim sqlDa As New MySql.Data.MySqlClient.MySqlDataAdapter

        sqlConn.ConnectionString = ruta
        sqlComm.Connection = sqlConn
        sqlComm.CommandTimeout = 999999
        ' The table name is formed by appending tipo, so tipo "Eje" targets DetalleAlumnoEje; only
        ' the test id is bound as a parameter.
        sqlComm.CommandText = "DELETE FROM DetalleAlumno" + tipo + " WHERE IdPrueba=@ID"
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@ID", ID)

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
            sqlConn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar registros de Detalle alumno " + tipo + ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            sqlConn.Close()
        End Try

    End Sub

End Class
