' Reads and writes the application's data through the shared members cn, cmd and da, which every
' method except the backup and restore routines reconfigures with the connection string it
' receives before running its own SQL. The read methods fill DataSets or DataTables of tests,
' questions, groups, surveys and response types. The write methods insert or update response
' types. The remaining methods check the server, create and load the database from a dump, and
' back up or restore a database file through a temporary folder at the root of a drive. Because cn
' and cmd carry their last connection string, text and parameters from one call to the next, calls
' must not overlap. Failures are reported with MsgBox, and the caller gets whatever was loaded so
' far, or False.
Imports MySql.Data.MySqlClient
Imports System.IO

Partial Public Class ConexionDB

    ''' <summary>
    ''' Builds a DataSet of seven tables in a fixed order and fills them one query at a time, all
    ''' through cmd and da. The later code and callers that use Tables(0) to Tables(6) depend on the
    ''' order of the Add calls below.
    ''' </summary>
    Public Shared Function getDataBase(ByVal rutacn As String) As DataSet
        Dim dsPruebas As New DataSet
        dsPruebas.Tables.Add("PruebasCurr")
        dsPruebas.Tables.Add("PruebasSIMCE")
        dsPruebas.Tables.Add("PruebasPSU")
        dsPruebas.Tables.Add("PruebasMiniPSU")
        dsPruebas.Tables.Add("Preguntas")
        dsPruebas.Tables.Add("Grupos")
        dsPruebas.Tables.Add("PreguntasAgrupadas")
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Every query puts a constant false Transferir flag in column 1, so each table has the
        ' same selectable column at the same position, followed by the identifier, name and
        ' descriptive columns.
        cmd.CommandText = "SELECT P.IdPruebaBase, CAST('0' AS BIT) AS Transferir, P.Nombre, A.Nombre AS Asignatura, G.Nombre AS Grado, Pr.Nombre AS " & _
                "Profesor, P.Fecha, P.PregC + P.PregA AS Preguntas, P.Formas FROM PruebasCurrBase P INNER JOIN Profesores Pr ON P.IdProfesor = Pr.IdProfesor " & _
                "INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura INNER JOIN Grados G ON G.IdGrado = R.IdGrado"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("PruebasCurr"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los modelos de pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            ' If any query fails, the method returns at once: tables after the failing one stay
            ' empty and their Transferir columns are not made writable.
            Return dsPruebas
        End Try
        cmd.CommandText = "SELECT P.IdPruebaBase, CAST('0' AS BIT) AS Transferir, P.Nombre, E.Nombre AS Ensayo, G.Nombre AS Grado, Pr.Nombre AS " & _
                "Profesor, P.Fecha, P.PregC + P.PregA AS Preguntas, P.Formas FROM PruebasSIMCEBase P INNER JOIN Profesores Pr ON P.IdProfesor = Pr.IdProfesor " & _
                "INNER JOIN EnsayosSIMCE E ON P.IdEnsayo = E.IdEnsayo INNER JOIN DistEnsayosSIMCE D ON E.IdEnsayo = D.IdEnsayo INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Grados G ON G.IdGrado = R.IdGrado"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("PruebasSIMCE"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los modelos de pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        ' PSU and mini PSU tests come from the same base table and are told apart only by PregME:
        ' rows with PregME = 0 go to PruebasPSU, and rows with PregME > 0 go to PruebasMiniPSU in
        ' the next query.
        cmd.CommandText = "SELECT P.IdPruebaBase, CAST('0' AS BIT) AS Transferir, P.Nombre, E.Nombre AS Ensayo, Pr.Nombre AS Profesor, P.Fecha, " & _
                "E.NumPreg AS Preguntas, P.Formas FROM PruebasPSUBase P INNER JOIN Profesores Pr ON P.IdProfesor = Pr.IdProfesor INNER JOIN EnsayosPSU E " & _
                "ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME = '0'"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("PruebasPSU"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los modelos de pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        cmd.CommandText = "SELECT P.IdPruebaBase, CAST('0' AS BIT) AS Transferir, P.Nombre, E.Nombre AS Ensayo, Pr.Nombre AS Profesor, P.Fecha, " & _
                "E.NumPreg AS Preguntas, P.Formas FROM PruebasPSUBase P INNER JOIN Profesores Pr ON P.IdProfesor = Pr.IdProfesor INNER JOIN EnsayosPSU E " & _
                "ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME > '0'"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("PruebasMiniPSU"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los modelos de pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        ' Loads only questions that belong to no group. Profesor shows 'Pública' when IdProfesor
        ' is 0 and otherwise the id as text, and 'Dificultad medida' shows 'No evaluada' when
        ' DificultadM is 0.
        cmd.CommandText = "SELECT P.IdPregunta, CAST('0' AS BIT) AS Transferir, P.Nombre, A.Nombre AS Asignatura, G.Nombre AS Grado, " & _
                "CASE P.IdProfesor WHEN '0' THEN 'Pública' ELSE CAST(P.IdProfesor AS NVARCHAR(50)) END AS Profesor, P.Dificultad, " & _
                "CASE P.DificultadM WHEN '0' THEN 'No evaluada' ELSE CAST(P.DificultadM AS NVARCHAR(50)) END AS 'Dificultad medida' " & _
                "FROM PreguntasBase P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel " & _
                "INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura INNER JOIN Grados G ON R.IdGrado = G.IdGrado WHERE IdPregunta NOT IN (SELECT IdPregunta FROM PreguntaEnGrupo)"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("Preguntas"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        cmd.CommandText = "SELECT G.IdGrupo, CAST('0' AS BIT) AS Transferir, G.Nombre FROM Grupos G"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("Grupos"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        ' Loads the grouped questions together with their IdGrupo. Because of the inner join on
        ' PreguntaEnGrupo, a question that belongs to two groups yields two rows.
        cmd.CommandText = "SELECT P.IdPregunta, CAST('0' AS BIT) AS Transferir, P.Nombre, A.Nombre AS Asignatura, G.Nombre AS Grado, " & _
                "CASE P.IdProfesor WHEN '0' THEN 'Pública' ELSE CAST(P.IdProfesor AS NVARCHAR(50)) END AS Profesor, P.Dificultad, " & _
                "CASE P.DificultadM WHEN '0' THEN 'No evaluada' ELSE CAST(P.DificultadM AS NVARCHAR(50)) END AS 'Dificultad medida', Gr.IdGrupo " & _
                "FROM PreguntasBase P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura " & _
                "INNER JOIN Grados G ON R.IdGrado = G.IdGrado INNER JOIN PreguntaEnGrupo PG ON P.IdPregunta = PG.IdPregunta INNER JOIN Grupos Gr ON PG.IdGrupo = Gr.IdGrupo " & _
                "WHERE P.IdPregunta IN (SELECT IdPregunta FROM PreguntaEnGrupo)"
        da.SelectCommand = cmd
        Try
            da.Fill(dsPruebas.Tables("PreguntasAgrupadas"))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return dsPruebas
        End Try

        ' Column 1 is Transferir in all seven tables, so making it writable lets callers tick rows
        ' for transfer.
        dsPruebas.Tables(0).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(1).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(2).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(3).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(4).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(5).Columns.Item(1).ReadOnly = False
        dsPruebas.Tables(6).Columns.Item(1).ReadOnly = False

        Return dsPruebas
    End Function

    ''' <summary>
    ''' prselec holds four arrays of test ids: curricular, SIMCE, PSU and mini PSU, in that order.
    ''' For each id, the matching distribution table is queried and its question ids are appended to
    ''' one table. Duplicates are then removed. All four inner arrays must exist, even if they are
    ''' empty.
    ''' </summary>
    Public Shared Function getPregsBase(ByVal rutacn As String, ByVal prselec As Long()()) As DataTable
        Dim dtPreguntas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        dtPreguntas.Columns.Add("IdPregunta", GetType(Long))

        cmd.CommandText = "SELECT IdPregunta FROM DistribucionPruebaCurr WHERE IdPruebaBase = @id"
        For Each id As Long In prselec(0)
            ' Clearing the parameters before each id keeps @id from being added twice to the
            ' reused cmd.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd
            Try
                da.Fill(dtPreguntas)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                Return dtPreguntas
            End Try
        Next

        cmd.CommandText = "SELECT IdPregunta FROM DistribucionPruebaSIMCE WHERE IdPruebaBase = @id"
        For Each id As Long In prselec(1)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd
            Try
                da.Fill(dtPreguntas)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                Return dtPreguntas
            End Try
        Next

        cmd.CommandText = "SELECT IdPregunta FROM DistribucionPruebaPSU WHERE IdPruebaBase = @id"
        For Each id As Long In prselec(2)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd
            Try
                da.Fill(dtPreguntas)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                Return dtPreguntas
            End Try
        Next
        ' Mini PSU tests share DistribucionPruebaPSU, so the command text set for prselec(2) is
        ' reused here unchanged.
        For Each id As Long In prselec(3)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd
            Try
                da.Fill(dtPreguntas)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las preguntas usadas en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                Return dtPreguntas
            End Try
        Next
        ' A question used by several selected tests is appended once per test. For example,
        ' question 12 in curricular test 5 and PSU test 7 gives two rows, and ToTable(True, ...)
        ' keeps one.
        dtPreguntas = dtPreguntas.DefaultView.ToTable(True, "IdPregunta")
        Return dtPreguntas
    End Function

    ''' <summary>
    ''' Backs up the database to DB50.bak inside ruta. The file is first written to a fixed folder
    ''' at the root of ruta's drive, the folder whose permissions are granted below, and then copied
    ''' to ruta. Returns True only if every step succeeds.
    ''' </summary>
    Public Shared Function respaldaBase(ByVal rutacn As String, ByVal ruta As String) As Boolean
        ' ruta must begin with a drive root of three characters. For "D:\Respaldos", the root is
        ' "D:\". These Substring calls run outside the Try, so a shorter path throws to the
        ' caller.
        IO.Directory.CreateDirectory(ruta.Substring(0, 3) & "Talnevio")
        ' The batch file grants full control on the temporary folder to the account named in the
        ' icacls line. The backup waits for it to finish.
        File.WriteAllText(Application.StartupPath & "\Permisos.bat", "icacls " & ruta.Substring(0, 3) & "Talnevio " & "/grant " & "MSSQL$" & "TALNEVIO:(F,WD)")
        Process.Start(Application.StartupPath & "\Permisos.bat").WaitForExit()
        Dim res As Boolean = False
        Dim cn As New MySqlConnection(rutacn)
        Try
            ' The server writes the backup itself, so the @ruta path is resolved on the server's
            ' side. The statement runs on a new local connection, not on the shared cn.
            Dim com = New MySqlCommand("USE master; " + "BACKUP DATABASE DB50 TO DISK = @ruta; USE DB50", cn)
            com.Parameters.AddWithValue("@ruta", ruta.Substring(0, 3) & "Talnevio\DB50.bak")
            cn.Open()
            com.ExecuteNonQuery()
            cn.Close()
            ' The copy overwrites any earlier DB50.bak in ruta. Deleting the file before the
            ' folder is required, because Directory.Delete fails on a folder that is not empty.
            File.Copy(ruta.Substring(0, 3) & "Talnevio\DB50.bak", ruta & "\DB50.bak", True)
            File.Delete(ruta.Substring(0, 3) & "Talnevio\DB50.bak")
            Directory.Delete(ruta.Substring(0, 3) & "Talnevio")
            res = True
        Catch ex As Exception
            ' A failure at any step skips the steps after it, so the temporary file and folder can
            ' be left behind and res stays False.
            Call MsgBox(ex.Message)
            cn.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Mirrors respaldaBase in reverse: it copies ruta\DB50.bak into the temporary folder on the
    ''' drive root, grants permissions, restores with REPLACE over the existing database, and then
    ''' removes the temporary copy. Returns True only on full success.
    ''' </summary>
    Public Shared Function restauraBase(ByVal rutacn As String, ByVal ruta As String) As Boolean
        IO.Directory.CreateDirectory(ruta.Substring(0, 3) & "Talnevio")
        File.Copy(ruta & "\DB50.bak", ruta.Substring(0, 3) & "Talnevio\DB50.bak", True)
        File.WriteAllText(Application.StartupPath & "\Permisos.bat", "icacls " & ruta.Substring(0, 3) & "Talnevio " & "/grant " & "MSSQL$" & "TALNEVIO:(F,WD)")
        Process.Start(Application.StartupPath & "\Permisos.bat").WaitForExit()
        Dim res As Boolean = False
        ' The shared cn is closed if it is open, so it does not keep a session open while the
        ' restore replaces the database. The restore itself uses a separate connection.
        If (cn.State = ConnectionState.Open) Then
            cn.Close()
        End If
        Dim conexion As New MySqlConnection(rutacn)
        Try
            Dim com = New MySqlCommand("USE master; " + "RESTORE DATABASE DB50 FROM DISK = @ruta WITH REPLACE; USE DB50", conexion)
            com.Parameters.AddWithValue("@ruta", ruta.Substring(0, 3) & "Talnevio\DB50.bak")
            conexion.Open()
            com.ExecuteNonQuery()
            conexion.Close()
            File.Delete(ruta.Substring(0, 3) & "Talnevio\DB50.bak")
            Directory.Delete(ruta.Substring(0, 3) & "Talnevio")
            res = True
        Catch ex As Exception
            Call MsgBox(ex.Message)
            conexion.Close()
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns 1 if cn opens with rutacn and 2 if it fails, after showing a connection error. It
    ''' leaves cn's connection string set to rutacn.
    ''' </summary>
    Public Shared Function CheckDatabaseExists(ByVal rutacn As String) As Integer
        'comprueba si existe la base de datos
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cn.Open()
            resultado = 1
            cn.Close()
        Catch ex As Exception
            MsgBox("No se pudo establecer la conexión con el servidor", MsgBoxStyle.Critical, "Error de conexión")
            cn.Close()
            resultado = 2
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Returns -1 if the server cannot be reached with rutasys. It returns 0 if the server is
    ''' reachable but rutacn cannot open, which is read as the database not existing, and 1 if both
    ''' open. Only the first failure shows a message.
    ''' </summary>
    Public Shared Function CheckDatabaseExists2(ByVal rutasys As String, ByVal rutacn As String) As Integer
        'comprueba si existe la base de datos
        Dim resultado As Integer = 1
        cn.ConnectionString = rutasys
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cn.Open()
            cn.Close()
        Catch ex As Exception
            MsgBox("No se pudo establecer la conexión con el servidor", MsgBoxStyle.Critical, "Error de conexión")
            cn.Close()
            resultado = -1
            Return resultado
        End Try

        ' Reached only when rutasys opened, so a failure here points to the database named in
        ' rutacn rather than to the server.
        cn.ConnectionString = rutacn
        Try
            cn.Open()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            resultado = 0
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Creates the database with rutasys, then connects with rutacn and imports the dump file at
    ''' rutadbb. Returns True on success and False on any failure.
    ''' </summary>
    Public Shared Function crearDB(ByVal rutacn As String, ByVal rutasys As String, ByVal rutadbb As String) As Boolean
        Dim result As Boolean = True

        cn.ConnectionString = rutasys
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "CREATE DATABASE  IF Not EXISTS `TalnevioDB8` /*!40100 DEFAULT CHARACTER SET utf8 */;"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            result = False
            cn.Close()
            MsgBox(ErrorToString())
            ' Exit Function returns the function's implicit value, which is False for a Boolean,
            ' not the local result. The caller still gets False.
            Exit Function
        End Try

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Raises the server-wide limit to 1024*1024*1024 = 1073741824 bytes, so large statements
        ' in the dump fit in one packet during the import.
        cmd.CommandText = "SET GLOBAL max_allowed_packet=1024*1024*1024;"

        Dim comando As New MySqlCommand("", cn)
        ' MySqlBackup works through comando, which is bound to the shared cn. That is why cn is
        ' opened before ImportFromFile and closed after it.
        Dim backup As New MySqlBackup(comando)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            cn.Open()
            backup.ImportFromFile(rutadbb)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            result = False
            MsgBox(ErrorToString())
            Exit Function
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns only active surveys, oldest Fecha first. On error it shows a message and returns the
    ''' table empty or partly filled.
    ''' </summary>
    Public Shared Function loadEncuestas(ByVal rutacn As String) As DataTable
        Dim dtEncuestas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Personalizada is 'SI' when the survey has at least one EncuestasBase row. DISTINCT
        ' collapses the repeated rows that the left join produces when several base rows match.
        cmd.CommandText = "SELECT distinct E.IdEncuesta, E.Nombre, E.Temas, E.Preguntas, E.Fecha, E.Activo, CASE when EB.IdEncuestaBase is null then 'NO' ELSE 'SI' END AS 'Personalizada' FROM Encuestas E left join EncuestasBase EB on E.IdEncuesta = EB.IdEncuesta where E.Activo = 1 order by Fecha asc "

        da.SelectCommand = cmd
        Try
            da.Fill(dtEncuestas)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las encuestas almacenadas en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return dtEncuestas
    End Function

    ''' <summary>
    ''' Returns every row of Tipos sorted by Nombre, or an empty table after showing a message if
    ''' the query fails.
    ''' </summary>
    Public Shared Function loadTipoResp(ByVal rutacn As String) As DataTable
        Dim dtTipos As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT * FROM Tipos ORDER BY Nombre"

        da.SelectCommand = cmd
        Try
            da.Fill(dtTipos)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los tipos de pregunta disponibles. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return dtTipos
    End Function

    ''' <summary>
    ''' Inserts one response type with up to five labels, A to E, and its option count. A failure is
    ''' shown and the type is not added. Nothing is returned to tell the caller.
    ''' </summary>
    Public Shared Sub addTipo(ByVal rutacn As String, ByVal nombre As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String, ByVal e As String, ByVal opciones As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "INSERT INTO Tipos(Nombre, Opciones, A, B, C, D, E) VALUES(@nombre, @opciones, @a, @b, @c, @d, @e)"
        ' cmd may still hold parameters from an earlier call, such as @id from getPregsBase, so
        ' they are cleared before this insert's own parameters are added.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@opciones", opciones)
        cmd.Parameters.AddWithValue("@a", a)
        cmd.Parameters.AddWithValue("@b", b)
        cmd.Parameters.AddWithValue("@c", c)
        cmd.Parameters.AddWithValue("@d", d)
        cmd.Parameters.AddWithValue("@e", e)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al insertar el tipo definido. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Updates the name and the five labels of the type with IdTipo = id. Opciones is not part of
    ''' the update, so a type keeps the option count it was inserted with.
    ''' </summary>
    Public Shared Sub updateTipo(ByVal rutacn As String, ByVal nombre As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String, ByVal e As String, ByVal id As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Tipos SET Nombre = @nombre, A = @a, B = @b, C = @c, D = @d, E = @e WHERE IdTipo = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@a", a)
        cmd.Parameters.AddWithValue("@b", b)
        cmd.Parameters.AddWithValue("@c", c)
        cmd.Parameters.AddWithValue("@d", d)
        cmd.Parameters.AddWithValue("@e", e)
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el tipo definido. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

End Class
