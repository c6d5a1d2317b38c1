' Reads and writes the axis (Ejes) catalogue of a MySQL database: areas, sub-axes, OAH rows,
' linked subjects and grades, plus the creation and renaming of axes. Every method reuses the same
' cn, cmd and da. Each one first assigns the caller's connection string, then rebuilds the command
' text and clears the parameters, so calls must not overlap. Loaders hand cmd to da and fill a
' DataTable or DataSet, while writers open cn, execute, and close it around each statement. The
' creation methods chain their steps: insert, take the generated id, read that row back, then
' insert link rows keyed by it. Any failure shows a message box and returns or stops with whatever
' was built so far.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Carga los registros universitarios de un subtipo asociados a un tipo
    ''' </summary>
    ''' <param name="rutacn">connection string</param>
    ''' <param name="IdEnsayo">ID del ensayo</param>
    ''' <param name="Tipo">Ejes o Habilidades</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function loadEshSecundarioTodosUNI(ByVal rutacn As String, ByVal IdEnsayo As Integer, ByVal Tipo As String, ByVal SubTipo As String, ByVal IdTipo As Integer) As DataTable
        Dim dt As New DataTable
        ' SubTipo is kept unchanged for the selected id column, while subT carries the plural used
        ' in the table name. Only "Area" is pluralised; any other SubTipo is used as given in both
        ' places.
        Dim subT As String = SubTipo
        If subT = "Area" Then
            subT = "Areas"
        End If
        ' Tipo is rewritten in place, so the WHERE column becomes IdEjes for "Eje". Any other
        ' value is spliced in as given.
        If Tipo = "Eje" Then
            Tipo = "Ejes"
        End If
        ' There is no Open call here because da.Fill opens a closed connection itself and closes
        ' it again when done, so cn is left as it was found.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Trace with Tipo = "Eje", SubTipo = "Area" and IdTipo = 3: the text becomes SELECT
        ' DISTINCT E.IdArea, E.Nombre, E.Visible FROM AreasUniversitario E WHERE E.IdEjes=
        ' @idtipo, with @idtipo bound to 3. Only IdTipo travels as a parameter; the names are part
        ' of the text.
        cmd.CommandText = "SELECT DISTINCT E.Id" + SubTipo + ", E.Nombre, E.Visible FROM " + subT + "Universitario E WHERE E.Id" + Tipo + "= @idtipo ORDER BY Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idtipo", IdTipo)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            ' ErrorToString() with no argument gives the message of the error the Catch has just
            ' taken. Closing cn afterwards lets the next method start from a closed connection,
            ' and the caller still receives dt, empty or partly filled.
            MsgBox("Se produjo un error al cargar existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Función para cargar las Áreas de la tabla Areas que pertenecen a un eje.
    ''' </summary>
    ''' <param name="id">IdEje</param>
    ''' <returns>DataTable con las Áreas</returns>
    ''' <remarks>2013.02.01 (2012.04.20)</remarks>
    Public Shared Function loadAreasEnsayo(ByVal rutacn As String, ByVal id As Integer, ByVal area As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Only active areas linked to the axis through RelEjesAreas are returned. DISTINCT removes
        ' repeats when the same area is linked to the axis more than once, and rows are sorted by
        ' the Area alias.
        cmd.CommandText = "SELECT DISTINCT A.Nombre AS Area, A.IdArea, A.Activo FROM Areas A INNER JOIN RelEjesAreas R ON A.IdArea = R.IdArea " & _
            " WHERE R.IdEje = @id AND A.Activo='1' ORDER BY Area ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@area", area)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las áreas de ensayo existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function loadOAH(ByVal rutacn As String, ByVal id As Integer, ByVal OAH As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' S.IdOAH > @oah is an exclusive lower bound. With OAH = 10, only active rows with ids 11
        ' and up linked to the given IdHabilidad come back, and OAH = 0 returns every positive id.
        cmd.CommandText = "SELECT DISTINCT S.Nombre AS OAH, S.IdOAH, S.Activo FROM OAH S INNER JOIN RelHabsOAH R ON S.IdOAH = R.IdOAH WHERE R.IdHabilidad = @id AND S.IdOAH > @oah" & _
            " AND S.Activo='1' ORDER BY OAH ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@oah", OAH)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function loadSubEjes(ByVal rutacn As String, ByVal subeje As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' There is no Activo filter here, so inactive sub-axes are included. Because R.IdEje is
        ' selected, a sub-axis linked to two axes yields two rows despite DISTINCT. The ordering
        ' groups rows by axis, then by name, and subeje = 0 returns every positive id.
        cmd.CommandText = "SELECT DISTINCT S.Nombre AS Subeje, S.IdSubeje, S.Activo, R.IdEje FROM Subejes S INNER JOIN RelEjesSubejes R ON S.IdSubeje = R.IdSubeje WHERE S.IdSubeje > @subeje" & _
            " ORDER BY R.IdEje ASC, Subeje ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@subeje", subeje)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Closing cn on failure keeps the next caller from finding it left open; the table
            ' returned may be empty.
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Función para cargar las asignaturas asociadas a un eje.
    ''' </summary>
    ''' <param name="id">Id del eje a cargar las asignaturas</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>2013.04.09</remarks>
    Public Shared Function loadAsigs(ByVal rutacn As String, ByVal id As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Walks the axis through EjesEnRel to RelAsigGrad to Asignaturas. GROUP BY A.Nombre leaves
        ' one row per subject name even when the axis is linked to several grades of it, and an
        ' axis with no links gives an empty table.
        cmd.CommandText = "SELECT A.Nombre FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN EjesEnRel ER ON R.IdRel = ER.IdRel " & _
            "WHERE ER.IdEje = @id GROUP BY A.Nombre ORDER BY A.Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los las asignaturas asociadas al eje seleccionado. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Carga los grados existentes en la base de datos.
    ''' </summary>
    ''' <returns>Dataset con dos tablas, para los grados asociados y los que no.</returns>
    ''' <remarks>2013.03.08</remarks>
    Public Shared Function loadGrads(ByVal rutacn As String, ByVal eje As Integer, ByVal asig As Integer) As DataSet
        Dim ds As New DataSet
        ' Both tables are created before any query, so callers can always read Tables(0) and
        ' Tables(1). Any query that is not run or fails leaves its table empty.
        ds.Tables.Add()
        ds.Tables.Add()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' eje = 0 means no axis is chosen: table 0 receives every grade of the subject ordered by
        ' IdGrado, and table 1 stays empty.
        If eje = 0 Then
            cmd.CommandText = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)
            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                ' Returning here hands back the DataSet with table 0 as far as it was filled.
                Return ds
            End Try
        Else
            'Primera tabla con los grados no inscritos en el eje
            cmd.CommandText = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE G.IdGrado NOT IN (SELECT R.IdGrado FROM RelAsigGrad R INNER JOIN EjesEnRel ER ON R.IdRel = ER.IdRel WHERE ER.IdEje = @eje) AND R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            cmd.Parameters.AddWithValue("@asig", asig)
            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                ' An early return skips the second query, so after a failure in the first one
                ' table 1 is empty.
                Return ds
            End Try
            'Segunda parte con los grados inscritos en el eje
            cmd.CommandText = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE G.IdGrado IN (SELECT R.IdGrado FROM RelAsigGrad R INNER JOIN EjesEnRel ER ON R.IdRel = ER.IdRel WHERE ER.IdEje = @eje) AND R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            cmd.Parameters.AddWithValue("@asig", asig)
            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(1))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return ds
            End Try
        End If
        Return ds
    End Function

    ''' <summary>
    ''' Función para cargar las asignaturas que estén asociadas a un eje, o todos los ejes (pasando id = 0)
    ''' </summary>
    ''' <param name="ideje">El Id del eje</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>2013.02.01 (modif.12.09.27)</remarks>
    Public Shared Function loadAsigsEje(ByVal rutacn As String, ByVal ideje As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' With ideje = 0 only active subjects are listed, using a query with no placeholders. The
        ' per-axis branch has no Activo condition and relies on DISTINCT to drop repeats from
        ' subjects linked through several grades.
        If ideje = 0 Then
            'En caso de querer cargar todas las asignaturas
            cmd.CommandText = "SELECT A.Nombre, A.IdAsignatura FROM Asignaturas A WHERE A.Activo = 1 ORDER BY A.Nombre ASC"
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
        Else
            'Para cargar las asignaturas de un eje en específico
            cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAsignatura FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN EjesEnRel ER ON R.IdRel = ER.IdRel WHERE ER.IdEje = @eje ORDER BY A.Nombre ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Función para crear nuevos ejes
    ''' </summary>
    ''' <param name="nombre">Nombre del eje</param>
    ''' <param name="grados">Tabla con los IDRel a insertar en el eje</param>
    ''' <remarks>2013.03.08 modif.13.04.14</remarks>
    Public Shared Function addEje(ByVal rutacn As String, ByVal nombre As String, ByVal grados As DataTable, Optional ByVal Mineduc As Integer = 1) As Integer
        ' respuesta stays 0 until the insert succeeds, so a 0 result means no axis was created.
        ' After that it carries the new IdEje.
        Dim respuesta As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Mineduc is 1 when the caller omits it.
        cmd.CommandText = "INSERT INTO Ejes(Nombre, Mineduc) VALUES (@nombre, @Mineduc)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@Mineduc", Mineduc)
        Try
            ' Spins until cn reports Closed, because Open on an already open connection throws.
            ' Each statement below repeats this wait before opening.
            Do Until cn.State = ConnectionState.Closed
            Loop
            cn.Open()
            cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment id generated by this insert on this connection
            ' and must be read before Close. CInt narrows it from Long.
            respuesta = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return respuesta
        End Try

        ' The new axis id is taken from the insert above and confirmed by reading its row back.
        ' If the row is not found the read gives Nothing and respuesta becomes 0.
        cmd.CommandText = "SELECT IdEje FROM Ejes WHERE IdEje = @eje"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", respuesta)
        Try
            Do Until cn.State = ConnectionState.Closed
            Loop
            cn.Open()
            respuesta = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return respuesta
        End Try

        ' Writes one link row per row of grados, taking the IdRel from column 1, which matches the
        ' Nombre, IdRel layout loadGrads returns. An empty grados table adds no links, but the
        ' axis and its default area are still written.
        cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES (@eje, @rel)"
        For Each fila As DataRow In grados.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", respuesta)
            cmd.Parameters.AddWithValue("@rel", fila(1))
            Try
                Do Until cn.State = ConnectionState.Closed
                Loop
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' A failure here returns the new id, not 0, so a nonzero result does not prove
                ' that every link or the default area was written. Rows inserted earlier stay in
                ' the database.
                Return respuesta
            End Try
        Next

        'Insertar el eje en la tabla RelEjesAreas con el área -por defecto- 1
        cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES (@eje, '1')"
        ' The area id is fixed in the SQL text, so only the axis id is bound.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", respuesta)
        Try
            Do Until cn.State = ConnectionState.Closed
            Loop
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el eje y área por defecto en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return respuesta
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Creates a row with PME set in Ejes when tipo is 1, otherwise in Habilidades. The row is
    ''' linked to a fixed set of IdRel values chosen by idensayo, and axes may also get areas built
    ''' from the items of subejes. Unlike addEje, it returns nothing and opens cn without waiting,
    ''' so cn must be closed on entry.
    ''' </summary>
    Public Shared Sub addEjePME(ByVal rutacn As String, ByVal nombre As String, ByVal subejes As ListBox, ByVal indicadores As Integer, ByVal tipo As Integer, ByVal idensayo As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If tipo = 1 Then
            cmd.CommandText = "INSERT INTO Ejes(Nombre,PME) VALUES (@nombre,@pme)"
        Else
            cmd.CommandText = "INSERT INTO Habilidades(Nombre,PME) VALUES (@nombre,@pme)"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@pme", True)

        Dim respuesta As Integer = 0
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' The generated id must be read before Close, and a failure here stops the sub with
            ' nothing else written.
            respuesta = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        If tipo = 1 Then
            cmd.CommandText = "SELECT IdEje FROM Ejes WHERE IdEje = @nuevo"
        Else
            cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE IdHabilidad = @nuevo"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", respuesta)
        Try
            cn.Open()
            ' A missing row gives Nothing, which becomes 0 in respuesta.
            respuesta = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' The same parameter names serve both tables, so @eje holds an IdHabilidad when tipo is
        ' not 1.
        If tipo = 1 Then
            cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES (@eje, @rel)"
        Else
            cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES (@eje, @rel)"
        End If

        Dim tabla As New DataTable
        tabla.Columns.Add("IdRel", GetType(Integer))

        ' Each listed idensayo maps to its own fixed IdRel list. Any other value, including 0,
        ' leaves tabla empty, so no link rows are written. For example, idensayo = 4 adds two rows
        ' and therefore two link inserts.
        Select Case idensayo
            Case 1
                tabla.Rows.Add(45)
                tabla.Rows.Add(46)
                tabla.Rows.Add(47)
                tabla.Rows.Add(48)
                tabla.Rows.Add(49)
                tabla.Rows.Add(50)
                tabla.Rows.Add(51)
                tabla.Rows.Add(52)
            Case 2
                tabla.Rows.Add(57)
                tabla.Rows.Add(58)
                tabla.Rows.Add(59)
                tabla.Rows.Add(60)
                tabla.Rows.Add(61)
                tabla.Rows.Add(62)
                tabla.Rows.Add(63)
                tabla.Rows.Add(64)
            Case 3
                tabla.Rows.Add(33)
                tabla.Rows.Add(34)
                tabla.Rows.Add(35)
                tabla.Rows.Add(36)
                tabla.Rows.Add(37)
                tabla.Rows.Add(38)
            Case 4
                tabla.Rows.Add(39)
                tabla.Rows.Add(40)
            Case 6
                tabla.Rows.Add(53)
                tabla.Rows.Add(54)
                tabla.Rows.Add(55)
                tabla.Rows.Add(56)
            Case 7
                tabla.Rows.Add(65)
                tabla.Rows.Add(66)
                tabla.Rows.Add(67)
                tabla.Rows.Add(68)
            Case 8
                tabla.Rows.Add(41)
                tabla.Rows.Add(42)
                tabla.Rows.Add(43)
                tabla.Rows.Add(44)
            Case 5
                tabla.Rows.Add(11)
                tabla.Rows.Add(12)
                tabla.Rows.Add(13)
                tabla.Rows.Add(14)
                tabla.Rows.Add(15)
                tabla.Rows.Add(16)
                tabla.Rows.Add(17)
                tabla.Rows.Add(18)
        End Select

        ' IdRel comes from column 0 here, the only column of tabla. An error stops the sub,
        ' leaving the main row and any earlier links in place.
        For Each fila As DataRow In tabla.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", respuesta)
            cmd.Parameters.AddWithValue("@rel", fila(0))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

        ' Areas are created only for an axis (tipo 1) when indicadores is 2. Otherwise the new row
        ' gets no RelEjesAreas link at all, not even area 1, as areas hang only from axes.
        If indicadores = 2 And tipo = 1 Then
            Dim respuest As Integer = 0
            ' Each list item becomes a new Areas row with PME set, linked to the new axis.
            ' Duplicate texts in the list create separate areas, each with its own id.
            For Each stringitem As String In subejes.Items
                cmd.CommandText = "INSERT INTO Areas(Nombre, PME) VALUES (@subeje,@pme)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@subeje", stringitem)
                cmd.Parameters.AddWithValue("@pme", True)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' respuest is overwritten on each pass, so it always refers to the area
                    ' created in this iteration.
                    respuest = CInt(cmd.LastInsertedId)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear el Area Tematica en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                ' Each new area's id comes from its own insert and is confirmed by reading its row
                ' back, so the insert and the read must stay in this order.
                cmd.CommandText = "SELECT IdArea FROM Areas WHERE IdArea = @area"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@area", respuest)
                Try
                    cn.Open()
                    respuest = cmd.ExecuteScalar
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear el Area Tematica en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                ' Links the area just created to the axis id held in respuesta. Parameter names
                ' are reused, but @subeje now binds an IdArea.
                cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES (@eje, @subeje)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@eje", respuesta)
                cmd.Parameters.AddWithValue("@subeje", respuest)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear el Area Tematica en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            Next

            'Insertar el eje en la tabla RelEjesAreas con el área -por defecto- 1
            cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES (@eje, @subeje)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", respuesta)
            cmd.Parameters.AddWithValue("@subeje", 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el eje en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Renames an axis by id without checking its PME flag, so any Ejes row can be renamed. Zero
    ''' matching rows is not treated as an error, and cn is opened directly, so it must be closed on
    ''' entry.
    ''' </summary>
    Public Shared Sub updateEjePME(ByVal rutacn As String, ByVal eje As Integer, ByVal nombre As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Ejes SET Nombre = @nombre WHERE IdEje = @eje"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", eje)
        cmd.Parameters.AddWithValue("@nombre", nombre)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            ' Closing cn after a failure leaves it ready for the next method's Open.
            MsgBox("Se produjo un error al actualizar el eje PME en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

End Class
