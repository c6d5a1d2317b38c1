Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    '-------------------------------------------Read de datos

    Public Shared Function nombre_oah(ByVal oah As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        ' The timeout is in seconds, so 999999 is about 11.6 days (999999 / 86400) rather than
        ' truly unlimited. A hung query keeps the UI thread blocked for that long.
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Nombre FROM OAH WHERE IdOAH=@idOAH"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idOAH", oah)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                ' ExecuteScalar returns only the first column of the first row. If no row matches
                ' it returns Nothing, ToString then throws, and this catch shows the message and
                ' returns "". A NULL Nombre comes back as DBNull, and its ToString is also "", so
                ' callers cannot tell "missing" from "empty".
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                ' With no argument, ErrorToString reads the Err object, which Visual Basic fills
                ' when a Catch runs, so the text shown is this exception's message.
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            ' This outer catch covers failures before the query runs, such as a bad connection
            ' string or an Open that fails.
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' Same lookup as nombre_oah, against the OAHPTU table.
    ''' </summary>
    Public Shared Function nombre_oahPTU(ByVal oah As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Nombre FROM OAHPTU WHERE IdOAH=@idOAH"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idOAH", oah)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' Same lookup as nombre_oah, against the OAHUniversitario table.
    ''' </summary>
    Public Shared Function nombre_oahUniversitario(ByVal oah As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Nombre FROM OAHUniversitario WHERE IdOAH=@idOAH"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idOAH", oah)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' Same as nombre_oah but reads the Detalle column. An unknown id gives "" after the error
    ''' message.
    ''' </summary>
    Public Shared Function detalle_oah(ByVal oah As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Detalle FROM OAH WHERE IdOAH=@idoah"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idoah", oah)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' An unknown indicator id shows the error message and returns "".
    ''' </summary>
    Public Shared Function nombre_ind_oah(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Nombre FROM IndicadorOAH WHERE IdIndicador=@id"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    Public Shared Function detalle_ind_oah(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Detalle FROM IndicadorOAH WHERE IdIndicador=@id"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' Returns the unit of an objective. With several linked units only the first row's unit is
    ''' returned. On any error inside the Try, including no matching row, the result is 0.
    ''' </summary>
    Public Shared Function unidad_oah(ByVal id As Integer, ByVal rutacn As String) As Integer
        Dim nombre As String = "0"

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT U.IdUnidad FROM Unidades U, RelUnidadOAH R WHERE R.IdOAH=@id AND U.IdUnidad=R.IdUnidad"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            nombre = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' nombre still holds its initial "0" here unless ExecuteScalar already succeeded, so
            ' the conversion gives 0.
            Return CInt(nombre)
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return CInt(nombre)
    End Function

    ''' <summary>
    ''' An unknown topic id shows the error message and returns "".
    ''' </summary>
    Public Shared Function nombre_tema(ByVal idtema As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Nombre FROM Temas WHERE IdTema=@tema"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@tema", idtema)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' One row per topic and answer type of the survey. Min and Max are the lowest and highest
    ''' Pregunta numbers of that pair. For example, questions 4 to 9 under a topic give Min = 4 and
    ''' Max = 9, and Nombre reads "topic: type". On error the table comes back without rows.
    ''' </summary>
    Public Shared Function grupo_tema(ByVal id As Integer, ByVal rutacn As String) As DataTable
        Dim DTgrupo As New DataTable '  Guardaremos el resultado en este DataTable

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT CONCAT (T.Nombre,': ',Tipos.Nombre) AS Nombre,MIN(Pregunta) AS Min,MAX(Pregunta) AS Max " &
            "FROM DistribucionEncuesta D INNER JOIN Temas T ON D.Tema=T.IdTema INNER JOIN Tipos ON Tipos.IdTipo = D.IdTipo " &
            "WHERE D.IdEncuesta = @id GROUP BY T.Nombre, Tipos.Nombre"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                ' Load reads the whole reader before returning, so the connection can be closed
                ' right after.
                DTgrupo.Load(cmd.ExecuteReader)
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return DTgrupo
    End Function

    ''' <summary>
    ''' Returns the skills linked to relation idrel, sorted by name. Skill 1 and skills with Mineduc
    ''' other than 0 are excluded. If nothing matches, the list is only skill 1.
    ''' </summary>
    Public Shared Function loadHabsAsig(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim dt As New DataTable

        With cn
            .ConnectionString = rutacn
        End With
        With cmd
            .Connection = cn
            .CommandTimeout = 999999
            ' Only skills that have a row in HabsEnRel for this relation are listed. DISTINCT
            ' removes the repeats that come from several matching HabsEnRel rows.
            .CommandText = "SELECT DISTINCT H.Nombre AS Habilidad, H.IdHabilidad,H.Activo  FROM  Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad  = HR.IdHabilidad WHERE H.Mineduc=0 and H.IdHabilidad  > 1 AND HR.IdRel = @idrel ORDER BY  Habilidad ASC"
            Try
                .Parameters.Clear()

                .Parameters.AddWithValue("@idrel", idrel)
                ' y las agregamos las definiciones a la consulta
                ' Abrimos la conexión
                cn.Open()
                ' Ejecutamos el comando y guardamos los datos en el DataTable
                dt.Load(.ExecuteReader)
                ' Cerramos la conexión
                cn.Close()
            Catch ex As Exception
                ' Si hubiera error, mostramos el mensaje de error
                MsgBox("Se produjo un error al cargar Habilidades en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Return dt
            End Try
            ' This fallback runs only when the first query succeeded with zero rows. A failed
            ' first query has already returned above.
            If dt.Rows.Count = 0 Then
                .CommandText = "SELECT DISTINCT H.Nombre AS Habilidad, H.IdHabilidad,H.Activo  FROM  Habilidades H WHERE H.IdHabilidad = 1"
                Try
                    ' The fallback query has no parameters, so @idrel is cleared before it runs.
                    .Parameters.Clear()
                    ' Abrimos la conexión
                    cn.Open()
                    ' Ejecutamos el comando y guardamos los datos en el DataTable
                    dt.Load(.ExecuteReader)
                    ' Cerramos la conexión
                    cn.Close()
                Catch ex As Exception
                    ' Si hubiera error, mostramos el mensaje de error
                    MsgBox("Se produjo un error al cargar Habilidades en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return dt
                End Try
            End If
        End With
        ' Retornamos el DataTable
        Return dt
    End Function

    ''' <summary>
    ''' Returns skill rows (IdHabilidad, Habilidad) for a subject relation, ordered by IdHabilidad.
    ''' idunidad &lt;= 0 means no unit filter. The optional filters take effect only when filtro is
    ''' True.
    ''' </summary>
    Public Shared Function loadHabsAsigTodas(ByVal rutacn As String, ByVal idrel As Integer, ByVal idunidad As Integer, Optional ByVal mineduc As Integer = 1, Optional ByVal pme As Integer = 0, Optional ByVal filtro As Boolean = False) As DataTable
        Dim dt As New DataTable
        Dim habMine As String = ""

        ' habMine is pasted into the SQL text instead of being passed as a parameter. Only Integer
        ' values reach it, so it holds nothing but digits and fixed text. With filtro = True and
        ' mineduc = 1 it reads " AND H.Mineduc= 1 ".
        If filtro = True Then
            habMine = habMine & " AND H.Mineduc= " & mineduc & " "
            If pme = 1 Then
                ' This is an assignment, not an append, so pme = 1 replaces the Mineduc filter.
                ' With filtro = True and pme = 1 the result is " AND H.PME=1 " whatever mineduc
                ' is.
                habMine = " AND H.PME=1 "
            End If
        End If

        With cn
            .ConnectionString = rutacn
        End With
        With cmd
            .Connection = cn
            .CommandTimeout = 999999

            ' The query branch and the @unidad parameter below must use the same idunidad > 0
            ' test. Otherwise the SQL names @unidad without a value, or gets a value it never
            ' uses.
            If (idunidad > 0) Then
                ' IdHabilidad 1 is let in through the OR whatever the relation is. It still has to
                ' pass the inner joins and the unit and habMine filters to appear.
                cmd.CommandText = "SELECT DISTINCT H.IdHabilidad, H.Nombre AS Habilidad FROM  Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad  = HR.IdHabilidad INNER JOIN RelUnidadHabs RU ON RU.IdHabilidad=H.IdHabilidad WHERE (H.IdHabilidad  =1 Or HR.IdRel = @idrel) AND  RU.IdUnidad=@unidad " & habMine & " ORDER BY  H.IdHabilidad ASC"
            Else
                .CommandText = "SELECT DISTINCT H.IdHabilidad, H.Nombre AS Habilidad FROM  Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad  = HR.IdHabilidad WHERE (H.IdHabilidad  = 1 Or HR.IdRel = @idrel) " & habMine & " ORDER BY H.IdHabilidad ASC"
            End If
            Try
                .Parameters.Clear()
                .Parameters.AddWithValue("@idrel", idrel)
                If idunidad > 0 Then .Parameters.AddWithValue("@unidad", idunidad)
                cn.Open()
                dt.Load(.ExecuteReader)
                cn.Close()
                ' This is a fallback so callers get at least the IdHabilidad 1 row. Load appends
                ' to the same, already empty table. The leftover parameters are not used by this
                ' text.
                If dt.Rows.Count < 1 Then
                    .CommandText = "SELECT DISTINCT H.IdHabilidad, H.Nombre AS Habilidad FROM  Habilidades H where H.IdHabilidad=1 "
                    cn.Open()
                    dt.Load(.ExecuteReader)
                    cn.Close()
                End If
            Catch ex As Exception
                MsgBox("Se produjo un Error al cargar Habilidades en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try

        End With
        Return dt
    End Function

    ''' <summary>
    ''' An unknown subject id shows the error message and returns "".
    ''' </summary>
    Public Shared Function nombre_asignatura(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT nombre FROM Asignaturas WHERE IdAsignatura = @id"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    ''' <summary>
    ''' Uses its own local connection and command, which hide the shared fields, so it does not
    ''' disturb or depend on their state. The name comes from the first matching row only.
    ''' </summary>
    Public Shared Function nombre_asig(ByVal idrel As Integer, ByVal rutacn As String) As String
        Dim cn As New MySql.Data.MySqlClient.MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim nombreAsig As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT A.Nombre FROM Asignaturas A, RelAsigGrad R WHERE A.IdAsignatura =R.IdAsignatura AND R.IdRel=@idrel"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)

            If cn.State() = ConnectionState.Closed Then cn.Open()
            Try
                nombreAsig = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombreAsig
            End Try

            If cn.State() = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombreAsig
        End Try

        Return nombreAsig
    End Function

    ''' <summary>
    ''' Turns the stored Medicion 1, 2 or 3 into "I", "II" or "III". Any other stored value gives
    ''' "Error".
    ''' </summary>
    Public Shared Function Medicion_PME(ByVal IDPRUEBA As Long, ByVal rutacn As String) As String
        Dim medicion As String = ""

        cn.ConnectionString = rutacn '  Indicamos la conexión al comando
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT Medicion FROM PruebasPME WHERE IdPrueba = @ID"
            '  Capturamos el error por si acaso y le damos un valor a las pre-definidas
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", IDPRUEBA)
            ' y las agregamos las definiciones a la consulta

            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Abrimos la conexión si no está abierta de antes
            Try
                medicion = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' This path returns the raw medicion, normally "", not a Roman numeral or "Error".
                ' A missing test therefore yields "", while an unknown value yields "Error".
                Return medicion
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return medicion
        End Try

        Dim Aux As String = ""
        If medicion = "1" Then
            Aux = "I"
        ElseIf medicion = "2" Then
            Aux = "II"
        ElseIf medicion = "3" Then
            Aux = "III"
        Else
            Aux = "Error"
        End If
        Return Aux
    End Function

    ''' <summary>
    ''' Looks up the grade name through the subject-grade relation idrel. Only the first matching
    ''' row is used.
    ''' </summary>
    Public Shared Function nombre_grado(ByVal idrel As Integer, ByVal rutacn As String) As String
        Dim nombre_grad As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn '  Preparamos la consulta
        cmd.CommandTimeout = 999999 '  Le damos tiempo ilimitado para que no se bote
        Try
            cmd.CommandText = "SELECT G.Nombre FROM Grados G, RelAsigGrad R WHERE G.IdGrado =R.IdGrado AND R.IdRel=@idrel"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)

            If cn.State() = ConnectionState.Closed Then cn.Open()
            Try
                nombre_grad = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre_grad
            End Try
            If cn.State() = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre_grad
        End Try
        Return nombre_grad
    End Function

End Class
