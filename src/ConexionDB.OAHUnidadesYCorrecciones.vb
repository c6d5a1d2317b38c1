' Shared data-access routines that read areas, OAH, indicators and units from a MySQL database
' into DataTables, check whether a test name is already taken, save per-question OAE and indicator
' choices, and delete students' corrections. Every method reuses the class-level shared `cn`
' connection and `cmd` command. Each one resets ConnectionString, Connection, CommandText and
' parameters, and opens and closes `cn` around each statement. Because that state is shared, calls
' must not overlap. A method that calls another, as deleteCorrecciones does with
' getidPruebaOnline, must let it finish before setting up `cmd` again. Errors are reported in
' message boxes, and loaders then return whatever their table holds.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB

    ''' <summary>
    ''' Builds one table from two queries: first the visible areas of axis `ideje`, then the row
    ''' with IdArea = 1. The second Load adds rows to the same table, so with no error the IdArea =
    ''' 1 row follows the axis rows.
    ''' </summary>
    Public Shared Function loadAreasTodosActivasUniversitario(ByVal rutacn As String, ByVal tipo As String, ByVal ideje As Integer) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT DISTINCT IdArea, Nombre AS Area, Visible as Activo FROM AreasUniversitario WHERE IdEjes = @eje  AND Visible=1  ORDER BY IdArea ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas temáticas en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' If the first query fails, this jump skips the second query and returns an empty
            ' table. A failure in the second query is only closed over, with no message.
            GoTo FINAL
        End Try

        ' This query runs whether or not the first one found rows. Parameters are cleared because
        ' this query uses none.
        cmd.CommandText = "SELECT DISTINCT IdArea, Nombre AS Area, Visible as Activo FROM AreasUniversitario WHERE IdArea = 1 ORDER BY IdArea ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()

        Catch ex As Exception
            cn.Close()
        End Try

FINAL:
        Return tablaAreas

    End Function

    Public Shared Function loadOAHAct(ByVal rutacn As String, ByVal id As Integer, idrel As Integer, idunidad As Integer) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If idunidad > 0 Then
            cmd.CommandText = "SELECT O.IdOAH,O.Nombre,O.Detalle, O.Activo,O.Mineduc FROM OAH O,  RelHabsOAH R,RelUnidadOAH U WHERE O.IdOAH = R.IdOAH AND R.IdHabilidad = @id AND O.Activo='1' AND O.IdOAH > 1 AND O.IdRel=@idrel AND O.IdOAH=U.IdOAH AND U.IdUnidad=@unidad ORDER BY O.Nombre ASC"
        Else
            cmd.CommandText = "SELECT O.IdOAH,O.Nombre,O.Detalle, O.Activo,O.Mineduc FROM OAH O, RelHabsOAH R WHERE O.IdOAH = R.IdOAH AND R.IdHabilidad = @id AND O.Activo='1' AND O.IdOAH > 1 AND O.IdRel=@idrel ORDER BY O.Nombre ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        ' @unidad is added only when the unit query is the one chosen, matching the branch above.
        If idunidad > 0 Then
            cmd.Parameters.AddWithValue("@unidad", idunidad)
        End If
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
            ' The fallback runs only when the filtered query found nothing. It loads just the
            ' IdOAH = 1 row, so if that row exists the caller gets one row instead of an empty
            ' table.
            If tablaAreas.Rows.Count < 1 Then
                cmd.CommandText = "SELECT O.IdOAH,O.Nombre,O.Detalle, O.Activo,O.Mineduc FROM OAH O WHERE O.IdOAH = 1"
                cmd.Parameters.Clear()
                cn.Open()
                tablaAreas.Load(cmd.ExecuteReader)
                cn.Close()
            End If
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los oah existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return tablaAreas

    End Function

    ''' <summary>
    ''' Unlike loadOAHAct, this has no fallback query. With `idunidad` = 0 the WHERE clause admits
    ''' IdOAH 1 next to the `idrel` rows, provided it is active and linked to skill `id`. With
    ''' `idunidad` &gt; 0, IdOAH 1 is excluded.
    ''' </summary>
    Public Shared Function loadOAHActTodos(ByVal rutacn As String, ByVal id As Integer, idrel As Integer, idunidad As Integer, Optional mineduc As Integer = 1, Optional filtro As Boolean = False) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim texto As String = ""
        ' `mineduc` is joined into the SQL text rather than passed as a parameter. Since it is an
        ' Integer, it yields digits, e.g. 0 gives " AND O.Mineduc= 0 ". With the default `filtro`
        ' = False, no Mineduc condition is added and `mineduc` has no effect.
        If filtro Then
            texto = texto + " AND O.Mineduc= " & mineduc & " "
        End If

        If idunidad > 0 Then
            cmd.CommandText = "SELECT O.IdOAH,O.Nombre,O.Detalle, O.Activo,O.Mineduc FROM OAH O,  RelHabsOAH R,RelUnidadOAH U WHERE O.IdOAH = R.IdOAH AND R.IdHabilidad = @id AND O.Activo='1' AND O.IdOAH >1 AND O.IdRel=@idrel AND O.IdOAH=U.IdOAH AND U.IdUnidad=@unidad " & texto & " ORDER BY O.Nombre ASC"
        Else
            cmd.CommandText = "SELECT O.IdOAH,O.Nombre,O.Detalle, O.Activo,O.Mineduc FROM OAH O, RelHabsOAH R WHERE O.IdOAH = R.IdOAH AND R.IdHabilidad = @id AND O.Activo='1' AND (O.IdOAH =1 Or O.IdRel=@idrel) " & texto & " ORDER BY O.Nombre ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        If idunidad > 0 Then
            cmd.Parameters.AddWithValue("@unidad", idunidad)
        End If
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los oah existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return tablaAreas

    End Function

    ''' <summary>
    ''' Returns active indicators linked to `oah` through RelOAHIndicador, leaving out IdIndicador
    ''' 1, sorted by name. No fallback, so no match gives an empty table.
    ''' </summary>
    Public Shared Function loadIndicadoresOAHAct(ByVal rutacn As String, ByVal oah As Integer) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadorOAH I,RelOAHIndicador R WHERE I.IdIndicador >1 AND I.IdIndicador = R.IdIndicador AND R.IdOAH=@oah AND I.Activo='1' ORDER BY I.Nombre ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oah", oah)
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OAH en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return tablaAreas

    End Function

    ''' <summary>
    ''' Same join as loadIndicadoresOAHAct, but indicator 1 is not excluded and an optional Mineduc
    ''' filter is built like the one in loadOAHActTodos. An empty result is replaced by the
    ''' IdIndicador = 1 row alone.
    ''' </summary>
    Public Shared Function loadIndicadoresOAHActTodos(ByVal rutacn As String, ByVal oah As Integer, Optional mineduc As Integer = 1, Optional filtro As Boolean = False) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim texto As String = ""
        If filtro Then
            texto = texto + " AND I.Mineduc= " & mineduc & " "
        End If

        cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadorOAH I,RelOAHIndicador R WHERE I.IdIndicador = R.IdIndicador AND R.IdOAH=@oah AND I.Activo='1' " & texto & " ORDER BY I.Nombre ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oah", oah)
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OAH en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' Jumping to FINAL after a failed main query skips the fallback, so an error returns
            ' an empty table rather than the indicator 1 row.
            GoTo FINAL
        End Try

        If tablaAreas.Rows.Count = 0 Then

            cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadorOAH I WHERE I.IdIndicador = 1 "
            Try
                cn.Open()
                cmd.Parameters.Clear()
                tablaAreas.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un Error al cargar Indicadores de Evaluación según OAH en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                GoTo FINAL
            End Try

        End If

FINAL:
        Return tablaAreas

    End Function

    ''' <summary>
    ''' Writes, for each grid row i, column 2 as IdOAE and column 6 as IdIndicador into
    ''' EjesHabs+`tipo` for question i + 1. For example, `tipo` "Curr" targets EjesHabsCurr and grid
    ''' row 0 updates Pregunta 1, so grid order must match question numbers.
    ''' </summary>
    Public Shared Sub updateOAE(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal dgv As DataGridView, pr As Estructuras.Prueba)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE EjesHabs" & tipo & " SET IdOAE = @oae, IdIndicador = @ind WHERE IdPrueba = @id AND Pregunta = @Pregunta"

        For i As Integer = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", dgv.Item(2, i).Value)
            cmd.Parameters.AddWithValue("@ind", dgv.Item(6, i).Value)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@Pregunta", i + 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la distribución de Objetivos de Aprendizaje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' The first failed row ends the method. Later rows are not written and
                ' updateDetalle is not called. Rows already updated are not undone here.
                Exit Sub
            End Try
        Next

        ' Reached only after every grid row was written without an exception.
        updateDetalle(rutacn, id, tipo, 4, pr)

    End Sub

    ''' <summary>
    ''' Lists all units of relation `idrel`, active or not, except IdUnidad 1, sorted by name, with
    ''' Numero exposed as column "N°".
    ''' </summary>
    Public Shared Function loadUnidadesAsig(ByVal rutacn As String, idrel As Integer) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT U.IdUnidad,U.Nombre,U.Numero as 'N°', U.Semestre,U.Activo FROM Unidades U WHERE U.IdUnidad>1 AND U.IdRel = @idrel ORDER BY U.Nombre ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return tablaAreas

    End Function

    ''' <summary>
    ''' Lists only active units of `idrel`, sorted by IdUnidad. Nombre is rebuilt as a label: Numero
    ''' 2, Semestre 1, Nombre "X" gives " (Unidad 2 / Semestre 1) X". CAST to char(2) keeps at most
    ''' two characters of each number.
    ''' </summary>
    Public Shared Function loadUnidadesAsigCurr(ByVal rutacn As String, idrel As Integer) As DataTable

        Dim tablaAreas As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT U.IdUnidad,CONCAT(' (Unidad ', CAST(U.Numero as char(2)),' / Semestre ',CAST(U.Semestre as char(2)) , ') ' , U.Nombre ) as Nombre,U.Numero as 'N°', U.Semestre,U.Activo FROM Unidades U WHERE U.IdUnidad>1 AND U.IdRel = @idrel and U.Activo=1 ORDER BY U.IdUnidad ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            tablaAreas.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")

            cn.Close()
        End Try

        Return tablaAreas

    End Function

    ''' <summary>
    ''' Returns True when a test named `nombre` already exists for the type. "TP" and "Base" return
    ''' False without querying.
    ''' </summary>
    Public Shared Function valida_prueba(ByVal tipo As String, ByVal nombre As String, ByVal idrel As Integer, ByVal rutacn As String) As Boolean

        If (tipo = "TP" Or tipo = "Base") Then
            Return False
        End If
        Dim existe As Boolean = False
        Dim cantidad As Integer = 0

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Mini types are checked against their base table, e.g. "PSUMini" queries PruebasPSU.
        If tipo = "PSUMini" Then tipo = "PSU"
        If tipo = "PTUMini" Then tipo = "PTU"

        Try

            ' These types count names only within relation `idrel`. The types in the ElseIf count
            ' names across the whole table.
            If tipo = "Curr" Or tipo = "Diag" Or tipo = "Universitario" Or tipo = "Libre" Or tipo = "PME" Then
                cmd.CommandText = "SELECT count(*) FROM Pruebas" & tipo & " WHERE Nombre=@nombre AND IdRel=@rel"
            ElseIf tipo = "Test" Or tipo = "SIMCE" Or tipo = "PSU" Or tipo = "PTU" Or tipo = "PSUMini" Then
                cmd.CommandText = "SELECT count(*) FROM Pruebas" & tipo & " WHERE Nombre=@nombre"
            End If

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            If (tipo = "Curr" Or tipo = "Diag" Or tipo = "Universitario" Or tipo = "Libre" Or tipo = "PME") Then
                cmd.Parameters.AddWithValue("@rel", idrel)
            End If

            ' Opens only if closed, because another routine may have left the shared connection
            ' open.
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' COUNT(*) comes back as a numeric scalar that CInt converts. Any count above zero
                ' means the name is taken.
                cantidad = CInt(cmd.ExecuteScalar())
                If cantidad > 0 Then
                    existe = True
                End If
            Catch ex As Exception
                ' A query failure shows a message and returns False, the same result as "name
                ' free".
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return existe
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return existe
        End Try


        Return existe

    End Function

    ''' <summary>
    ''' For each selected grid row, deletes that student's rows for test `id` from Resultados+`tipo`
    ''' and DetalleAlumno+`tipo`. For Curr, Libre, SIMCE and Diag it also deletes from Comentarios,
    ''' CorrAbtas and HojasAbtas. Then it removes the student's AlumnoPruebaOnline link when an
    ''' online test exists, and finally drops the rows from `data`.
    ''' </summary>
    Public Shared Sub deleteCorrecciones(ByVal ruta As String, ByRef data As DataTable, ByVal selectedRows As DataGridViewSelectedRowCollection, ByVal id As Integer, ByVal tipo As String)

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Called before the loop because getidPruebaOnline overwrites `cmd`'s text and parameters.
        ' Doing it inside the loop would clobber @id and @idal.
        Dim idprueba As Integer = getidPruebaOnline(id, tipo, ruta)

        For Each row As DataGridViewRow In selectedRows
            Try
                cmd.CommandText = "DELETE FROM Resultados" & tipo & " WHERE IdPrueba = @id AND IdAlumno = @idal"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@idal", row.Cells("IdAlumno").Value)
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()

                ' Reuses the @id and @idal parameters set for the Resultados delete; only
                ' CommandText changes between these statements.
                cmd.CommandText = "DELETE FROM DetalleAlumno" & tipo & " WHERE IdPrueba = @id AND IdAlumno = @idal"
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()

                If tipo = "Curr" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "Diag" Then
                    cmd.CommandText = "DELETE FROM Comentarios" & tipo & " WHERE IdPrueba = @id AND IdAlumno = @idal"
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()

                    cmd.CommandText = "DELETE FROM CorrAbtas" & tipo & " WHERE IdPrueba = @id AND IdAlumno = @idal"
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()

                    cmd.CommandText = "DELETE FROM HojasAbtas" & tipo & " WHERE IdPrueba = @id AND IdAlumno = @idal"
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End If


                If idprueba > 0 Then
                    cmd.CommandText = "DELETE FROM AlumnoPruebaOnline WHERE IdPruebaOnline = @idonline AND IdAlumno = @idal"
                    ' Added alongside @id and @idal. The list is cleared at the start of the next
                    ' student, so @idonline does not accumulate.
                    cmd.Parameters.AddWithValue("@idonline", idprueba)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                End If


            Catch ex As Exception
                ' A failure skips the remaining deletes for this student only; the loop continues
                ' with the next selected row.
                MsgBox("Se produjo un error al eliminar las correcciones de los alumnos seleccionados. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        Next

        ' Runs after all deletes, including for students whose delete failed. The filter is built
        ' from the value's text, e.g. "IdAlumno = 57". Only the first match is removed, and if no
        ' row matches, indexing (0) throws.
        For Each row As DataGridViewRow In selectedRows
            data.Rows.Remove(data.Select("IdAlumno = " & row.Cells("IdAlumno").Value.ToString)(0))
        Next

    End Sub

    ''' <summary>
    ''' Returns IdPruebaOnline for test `idprueba` of type `tipo`. It returns 0 when no row exists,
    ''' since CInt(Nothing) is 0, or when the query throws.
    ''' </summary>
    Public Shared Function getidPruebaOnline(ByVal idprueba As Integer, tipo As String, rutacn As String) As Integer

        Dim id As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdPruebaOnline FROM PruebaOnline where IdPrueba=@idprueba and TipoPrueba=@tipo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idprueba", idprueba)
        cmd.Parameters.AddWithValue("@tipo", tipo)

        Try
            ' Spins without pausing until the shared connection reports Closed, so callers must
            ' not leave `cn` open before calling this.
            Do While cn.State <> ConnectionState.Closed

            Loop
            cn.Open()
            id = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            id = 0
        End Try

        Return id

    End Function

End Class
