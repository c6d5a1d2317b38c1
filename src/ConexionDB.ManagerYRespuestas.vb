Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns the distinct answer dates stored for one survey, oldest first, so each date appears
    ''' once however many answers share it.
    ''' </summary>
    Public Shared Function getFechas(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable
        ' cn, cmd and da are the same objects reused by every method here, so each call must set
        ' the connection string, connection, command text and parameters again before using them.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT R.Fecha FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id ORDER BY Fecha"
        ' Clearing is needed because the shared command still holds the parameters of the previous
        ' call; without it they would stay on the command next to the new @id.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            ' Fill opens and closes the connection itself when it finds it closed, which is why no
            ' Open or Close appears here; on failure a message box is shown and the table is still
            ' returned, so callers get no exception.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las fechas. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function getTipos(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' DISTINCT is needed because several DistribucionEncuesta rows of the same survey can
        ' share one type; the result has one row per type, with its option count and its A to E
        ' columns.
        cmd.CommandText = "SELECT DISTINCT T.Nombre, T.IdTipo, T.Opciones, T.A, T.B, T.C, T.D, T.E FROM DistribucionEncuesta D INNER JOIN Encuestas E ON D.IdEncuesta = E.IdEncuesta INNER JOIN Tipos T ON D.IdTipo = T.IdTipo WHERE E.IdEncuesta = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los tipos de respuesta. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function getDistribucion(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Yields one row per question of the survey with its topic and the option count and id of
        ' its answer type, ordered by question so callers can walk it in question order.
        cmd.CommandText = "SELECT D.Pregunta, D.Tema, T.Opciones, T.IdTipo FROM DistribucionEncuesta D INNER JOIN Tipos T ON D.IdTipo = T.IdTipo WHERE D.IdEncuesta = @id ORDER BY D.Pregunta"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar la distribución por tema de las preguntas presentes en la encuesta seleccionada. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function
    Public Shared Function getRespuestasMasGrupo(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Ordering by Grupo and then Fecha keeps all answers of one group next to each other, in
        ' date order.
        cmd.CommandText = "SELECT R.Respuesta, R.Fecha, R.Grupo FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id order by Grupo, Fecha"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas de los encuestados. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same rows as getRespuestasMasGrupo, narrowed to one exact date and to the groups listed in
    ''' the comma-separated grupos string.
    ''' </summary>
    Public Shared Function getRespuestasMasGrupofiltro(ByVal rutacn As String, ByVal id As Long, ByVal grupos As String, ByVal fecha As Date) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        ' Each comma-separated item becomes its own parameter, after trimming spaces and then
        ' single quotes; for example "'3', '5'" gives @g0 = "3" and @g1 = "5" and the clause IN
        ' (@g0, @g1).
        Dim lista As String() = grupos.Split(","c)
        Dim nombres As New List(Of String)
        For i As Integer = 0 To lista.Length - 1
            nombres.Add("@g" & i)
            cmd.Parameters.AddWithValue("@g" & i, lista(i).Trim().Trim("'"c))
        Next
        ' Only the generated placeholder names are joined into the SQL text; the group values
        ' travel as parameters, so quotes in the input never reach the query text.
        cmd.CommandText = "SELECT R.Respuesta, R.Fecha, R.Grupo FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id and R.Fecha = @fecha and R.Grupo in (" & String.Join(", ", nombres) & ") order by Grupo, Fecha"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas de los encuestados. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function getRespuestas(ByVal rutacn As String, ByVal id As Long, ByVal filtro As String) As DataTable
        ' An empty filter is replaced by the single value 99999, so the split below always yields
        ' at least one item and the IN list is never empty.
        If filtro = "" Then filtro = "99999"
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        ' Uses the same splitting and trimming as getRespuestasMasGrupofiltro; for example "1,2"
        ' gives IN (@g0, @g1) with values "1" and "2".
        Dim grupos As String() = filtro.Split(","c)
        Dim nombres As New List(Of String)
        For i As Integer = 0 To grupos.Length - 1
            nombres.Add("@g" & i)
            cmd.Parameters.AddWithValue("@g" & i, grupos(i).Trim().Trim("'"c))
        Next
        ' No ORDER BY is given, so the row order is whatever the server returns.
        cmd.CommandText = "SELECT R.Respuesta, R.Fecha FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id and R.Grupo in (" & String.Join(", ", nombres) & ")"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas de los encuestados. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Stores one answer string for the survey in enc on the given date; grupo defaults to 0 when
    ''' the caller leaves it out.
    ''' </summary>
    Public Shared Sub addResp(ByVal rutacn As String, ByVal resp As String, ByVal enc As Estructuras.Encuesta, ByVal fecha As Date, Optional ByVal grupo As Integer = 0)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO ResultadosEncuesta(IdEncuesta, Respuesta, Fecha, Grupo) VALUES (@id, @resp, @fecha, @grupo)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", enc.Id)
        cmd.Parameters.AddWithValue("@resp", resp)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        cmd.Parameters.AddWithValue("@grupo", grupo)

        Try
            ' ExecuteNonQuery needs an open connection, unlike Fill, so it is opened here and
            ' closed on both the success and the error path.
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al guardar las respuestas. Error: " & ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Adds missing columns to an older database: each block selects a column, and if that select
    ''' fails the column is taken to be absent and added with ALTER TABLE.
    ''' </summary>
    Public Shared Sub checkPruebas(ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Mail FROM Alumnos"
        da.SelectCommand = cmd
        Dim data As New DataTable
        Try
            da.Fill(data)
        Catch ex As Exception
            ' Any failure of the probe, not only a missing column, leads to the ALTER; the
            ' connection is opened explicitly because ExecuteNonQuery does not open it.
            cn.Open()
            Try
                cmd.CommandText = "ALTER TABLE Alumnos ADD Mail CHAR(200) NOT NULL DEFAULT ''"
                cmd.ExecuteNonQuery()
            Finally
                ' The inner Try has no Catch, so a failing ALTER still closes the connection but
                ' its exception leaves checkPruebas and reaches the caller.
                cn.Close()
            End Try
        End Try
        ' Activo on PruebasCurr is the only probe for four tables: when it is missing, Activo is
        ' added to PruebasCurr, PruebasLibre, PruebasSIMCE and PruebasPSU together.
        cmd.CommandText = "SELECT Activo FROM PruebasCurr"
        da.SelectCommand = cmd
        data = New DataTable
        Try
            da.Fill(data)
        Catch ex As Exception
            cn.Open()
            Try
                cmd.CommandText = "ALTER TABLE PruebasCurr ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE PruebasLibre ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE PruebasSIMCE ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE PruebasPSU ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
            Finally
                cn.Close()
            End Try
        End Try
        ' Activo on Alumnos likewise stands for three tables, so Cursos and Asignaturas get the
        ' column in the same step.
        cmd.CommandText = "SELECT Activo FROM Alumnos"
        da.SelectCommand = cmd
        data = New DataTable
        Try
            da.Fill(data)
        Catch ex As Exception
            cn.Open()
            Try
                cmd.CommandText = "ALTER TABLE Alumnos ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE Cursos ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
                cmd.CommandText = "ALTER TABLE Asignaturas ADD Activo TINYINT(1) NOT NULL DEFAULT 1"
                cmd.ExecuteNonQuery()
            Finally
                cn.Close()
            End Try
        End Try
    End Sub


    Public Shared Function loadPruebas(ByVal rutacn As String, ByVal tipo As Integer) As DataTable 'grado = 0 (install o curr), 1 (TEST), 2 (PSU), 3 (MINI), 4 (LIBRE), 5 (PMEE), 7 (Encuestas)
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()

        ' The code reads PruebasCurr for 0, PruebasSIMCE for 1, PruebasPSU for both 2 and 3,
        ' PruebasLibre for 4, PruebasPME for 5, PruebasTest for 6, Encuestas for 7, PruebasDiag
        ' for 8 and PruebasPTU for 9; 2 and 3 split PruebasPSU by PregME equal to or greater than
        ' '0'.
        Select Case tipo
            Case 0
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Des AS 'Descuento', Activo FROM PruebasCurr"
            Case 1
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Activo FROM PruebasSIMCE"
            Case 2
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Activo FROM PruebasPSU WHERE PregME = '0'"
            Case 3
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Activo FROM PruebasPSU WHERE PregME > '0'"
            Case 4
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Des AS 'Descuento', Activo FROM PruebasLibre"
            Case 5
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Des AS 'Descuento', Activo FROM PruebasPME"
            Case 6
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Activo FROM PruebasTest"
            Case 7
                cmd.CommandText = "SELECT Nombre, Fecha, IdEncuesta, Temas, Preguntas, Activo FROM Encuestas"
            Case 8
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Des AS 'Descuento', Activo FROM PruebasDiag"
            Case 9
                cmd.CommandText = "SELECT Nombre, Fecha, IdPrueba, Formas, NotaMin AS 'Nota Mínima', P4 AS 'Porcentaje 4.0', P7 AS 'Porcentaje 7.0', Activo FROM PruebasPTU"
        End Select
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las pruebas existentes en la base de datos. Error: " & ErrorToString(), vbCritical, "Error")
            ' Returning here skips the rename below, so a failed load hands back the table without
            ' touching its columns.
            Return dt
        End Try
        ' For tipo 0 to 5 the fifth column (index 4, after Nombre, Fecha, IdPrueba and Formas) is
        ' the NotaMin alias and is renamed from 'Nota Mínima' to 'Nota mínima'; tipos 8 and 9 have
        ' the same column but keep the original alias.
        If tipo < 6 Then dt.Columns(4).ColumnName = "Nota mínima"
        Return dt

    End Function

    ''' <summary>
    ''' Writes back only the Activo flag of every table passed in, one table after another, through
    ''' a single shared update command whose parameters are bound to DataTable columns.
    ''' </summary>
    Public Shared Sub updatePruebas(ByVal rutacn As String, ByVal curr As DataTable, ByVal simce As DataTable, ByVal psu As DataTable, ByVal mini As DataTable, ByVal libre As DataTable, ByVal pmee As DataTable, ByVal alumnos As DataTable, ByVal cursos As DataTable, ByVal asigs As DataTable, ByVal enc As DataTable, ByVal tes As DataTable, ByVal diag As DataTable, ByVal PTU As DataTable)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        ' @a is filled from each row's current Activo value, so the value the user changed in the
        ' table is the one written.
        cmd.Parameters.Add(New MySqlParameter("@a", SqlDbType.Bit))
        cmd.Parameters("@a").SourceVersion = DataRowVersion.Current
        cmd.Parameters("@a").SourceColumn = "Activo"
        cmd.Parameters.Add(New MySqlParameter("@p", SqlDbType.BigInt))
        ' @p uses the row's original key value, so a row is matched by the id it was loaded with
        ' even if the id column was edited.
        cmd.Parameters("@p").SourceVersion = DataRowVersion.Original
        cmd.Parameters("@p").SourceColumn = "IdPrueba"

        cmd.CommandText = "UPDATE PruebasCurr SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        ' da.Update runs the update command for each modified row; each table has its own Try, so
        ' a failure in one table shows a message and the next table is still processed.
        Try
            da.Update(curr)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasDiag SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(diag)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasSIMCE SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(simce)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasPSU SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(psu)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        ' The mini table goes to PruebasPSU as well, because loadPruebas builds both psu and mini
        ' from PruebasPSU and only filters them by PregME.
        cmd.CommandText = "UPDATE PruebasPSU SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(mini)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasPTU SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(PTU)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasLibre SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(libre)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasPME SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(pmee)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "UPDATE PruebasTest SET Activo = @a WHERE IdPrueba = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(tes)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        ' From here the key column changes per table; every IdPrueba table must be updated before
        ' this line, because SourceColumn is never set back to IdPrueba.
        cmd.Parameters("@p").SourceColumn = "IdAlumno"
        cmd.CommandText = "UPDATE Alumnos SET Activo = @a WHERE IdAlumno = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(alumnos)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.Parameters("@p").SourceColumn = "IdCurso"
        cmd.CommandText = "UPDATE Cursos SET Activo = @a WHERE IdCurso = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(cursos)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.Parameters("@p").SourceColumn = "IdAsignatura"
        cmd.CommandText = "UPDATE Asignaturas SET Activo = @a WHERE IdAsignatura = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(asigs)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        ' Encuestas is keyed by IdEncuesta, the same column name loadPruebas selects for tipo 7.
        cmd.Parameters("@p").SourceColumn = "IdEncuesta"
        cmd.CommandText = "UPDATE Encuestas SET Activo = @a WHERE IdEncuesta = @p"
        da.UpdateCommand = cmd
        Try
            da.Update(enc)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        ' This message appears even when some of the updates above failed and showed an error.
        MsgBox("Cambios realizados", vbInformation, "Terminado")

    End Sub

    ''' <summary>
    ''' Builds the result skeleton only when data has no columns yet: one row per level name with
    ''' count and percentage at 0, four rows when niveles is 4 and three for any other value; a
    ''' table that already has columns is left unchanged.
    ''' </summary>
    Public Shared Sub analisisLogros(ByVal id As Long, ByRef data As DataTable, ByVal niveles As Integer, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String, ByVal niv4 As String)

        If data.Columns.Count = 0 Then
            data.Columns.Add("Nivel", GetType(String))
            data.Columns.Add("Cantidad", GetType(Integer))
            data.Columns.Add("Porcentaje respecto al total", GetType(Decimal))
            data.Rows.Add(New Object() {niv1, 0, 0})
            data.Rows.Add(New Object() {niv2, 0, 0})
            data.Rows.Add(New Object() {niv3, 0, 0})
            If niveles = 4 Then data.Rows.Add(New Object() {niv4, 0, 0})
        End If

    End Sub


    'Manager

    Public Shared Function checkManager(ByVal rutacn As String, ByVal correo As String, ByVal pass As String) As DataTable
        ' Looks up a manager whose Correo and Pass both match; an empty table means no match or a
        ' load error, since both paths return it.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The SET statements run first in the same command and return no rows, so the table Fill
        ' produces comes from the final SELECT.
        cmd.CommandText = "SET NAMES UTF8; SET CHARACTER SET UTF8;SELECT M.IdManager, M.Nombre, M.Pass, M.Activo FROM Manager M WHERE M.Correo = @correo AND M.Pass = @pass"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@correo", correo)
        cmd.Parameters.AddWithValue("@pass", pass)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al iniciar sesión. Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function ManIns(ByVal rutacn As String, ByVal IdManager As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Returns the clients linked to the manager through RelManagerCliente, one row per link.
        cmd.CommandText = "SELECT C.IdCliente,C.Nombre,C.Pass,C.Activo FROM Clientes C INNER JOIN RelManagerCliente R ON R.IdCliente = C.IdCliente WHERE R.IdManager=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IdManager)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un cargar instituciones relacionadas: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function nProfes(ByVal rutacn As String) As Integer
        Dim n As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' COUNT(*) comes back as a single value from ExecuteScalar; the connection is opened
        ' explicitly because ExecuteScalar, unlike Fill, needs it open.
        cmd.CommandText = "SELECT COUNT(*) FROM Profesores"
        Try
            cn.Open()
            ' CInt converts the count the server returns; on any error n stays 0, so a result of 0
            ' can mean either no rows or a failed query.
            n = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar número de profesores. Error: " & ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        Return n
    End Function

    Public Shared Function nUsuarios(ByVal rutacn As String) As Integer
        Dim n As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Counts only teachers with Admin = 1, in contrast to nProfes, which counts every row of
        ' Profesores.
        cmd.CommandText = "SELECT COUNT(*) FROM Profesores WHERE Admin=1"
        Try
            cn.Open()
            n = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar número de usuarios administradores. Error: " & ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        Return n
    End Function

    Public Shared Function nAlumnos(ByVal rutacn As String) As Integer
        Dim n As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Counts every student row, including those whose Activo flag is 0, since no filter is
        ' applied.
        cmd.CommandText = "SELECT COUNT(*) FROM Alumnos"
        Try
            cn.Open()
            n = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar número de alumnos en la base de datos. Error: " & ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        Return n
    End Function

End Class
