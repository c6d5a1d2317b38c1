Imports MySql.Data.Common
Imports MySql
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Partial Public Class ConexionDB

    Public Shared Function UpdatePregEnTipo(ByVal Ruta As String, ByVal IdPregunta As String, _
                                           ByVal siCurr As Integer, ByVal siDiag As Integer, _
                                           ByVal siPME As Integer) As Boolean
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        ' These locals hide the shared cn, cmd and da that other methods in this class reuse.
        ' Parameters added here therefore never pile up on the shared command, and this update
        ' cannot disturb a connection another method has open.
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        cn.ConnectionString = Ruta
        cmd.Connection = cn
        ' 999999 seconds is about eleven and a half days, so in practice the update is never cut
        ' off by the client timeout.
        cmd.CommandTimeout = 999999

        Try
            'Creamos un comando para realizar la consulta
            cmd.CommandText = "UPDATE PreguntaBaseEnTipo SET Curr =@Curr, Diag=@Diag, PME=@PME " & _
                                                            "WHERE IdPregunta=@IdPregunta"
            ' All four values are sent as parameters. The three flags go to Curr, Diag and PME
            ' exactly as passed, with no check on their range.
            cmd.Parameters.AddWithValue("@Curr", siCurr)
            cmd.Parameters.AddWithValue("@Diag", siDiag)
            cmd.Parameters.AddWithValue("@PME", siPME)
            cmd.Parameters.AddWithValue("@IdPregunta", IdPregunta.ToString)
            ' Opening only when Closed avoids the exception Open throws on a connection that is
            ' already open.
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            ' ExecuteNonQuery does not fail when no row has this IdPregunta. An unknown question
            ' therefore still reaches Return True.
            cmd.ExecuteNonQuery()

            If cn.State = ConnectionState.Open Then cn.Close()


        Catch ex As Exception
            'Muestra alerta
            If cn.State = ConnectionState.Open Then cn.Close()

            ' ErrorToString() with no argument reads the current Err object, which the Catch has
            ' filled from this exception.
            MessageBox.Show("No se pudo actualizar tabla Pregunta Base en Tipo . Error: " & ErrorToString(), _
                            "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' False is returned only after the alert is shown and the connection is closed, so the
            ' caller does not need to report the failure again.
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Uses the shared cn and cmd instead of locals. The connection string, command text and
    ''' parameters set here stay on those objects after the call returns.
    ''' </summary>
    Public Shared Function GetIdEnsayoPME(ByVal rutacn As String, ByVal idPrueba As String) As String
        ' "0" is the result when the query fails, since id is assigned only after ExecuteScalar
        ' succeeds.
        Dim id As String = "0"

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdEnsayo FROM PruebasPME where IdPrueba=@idPrueba"
        ' The shared command may still hold parameters from an earlier call, so they are cleared
        ' before @idPrueba is added.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idPrueba", idPrueba)

        Try

            cn.Open()
            id = CStr(cmd.ExecuteScalar)
            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar la fecha mínima. Error: " & ErrorToString(), _
                        MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return id
    End Function

    ''' <summary>
    ''' Returns the Nombre of every axis that RelUnidadEje links to the unit, with one row per link.
    ''' idunidad is a Long, so it is written into the SQL as plain digits.
    ''' </summary>
    Public Shared Function LoadEjesUnidad(ByVal rutacn As String, ByVal idunidad As Long) As DataTable
        Dim data As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM RelUnidadEje, Ejes where RelUnidadEje.IdEje=Ejes.IdEje and RelUnidadEje.IdUnidad=" & idunidad

        da.SelectCommand = cmd
        Try

            ' Fill opens the closed shared connection itself and closes it again, so there is no
            ' Open or Close here. On failure the empty table is returned after the alert.
            da.Fill(data)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar ejes de la unidad existentes en la base de datos. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")

        End Try
        Return data
    End Function


    ''' <summary>
    ''' Reads every EnsayosPME row with its three cut points. The result is an empty table when
    ''' loading fails.
    ''' </summary>
    Public Shared Function cargarconfiguracionPME(ByVal ruta As String) As DataTable
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Creamos una tabla para almacenar el resultado de la consulta
        Dim data As New DataTable
        ' No WHERE clause is used, so each test appears once per row stored in EnsayosPME.
        cmd.CommandText = "SELECT IdEnsayo, Nombre, corte1, corte2, corte3 FROM EnsayosPME"

        Try

            'Creamos un comando para realizar la consulta
            cmd.Parameters.Clear()
            cn.Open()
            data.Load(cmd.ExecuteReader)
            cn.Close()

        Catch ex As Exception
            'Muestra alerta
            MsgBox("Se produjo un error al cargar datos ensayos PME. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try


        'Retornamos la tabla
        Return data

    End Function
    ''' <summary>
    ''' Writes the three cut points of one test. The numbers are written into the SQL as text, so
    ''' 40, 55 and 70 for test 3 become "SET corte1 = 40, corte2 = 55, corte3 = 70 WHERE IdEnsayo =
    ''' 3;".
    ''' </summary>
    Public Shared Sub GuardaConfigPME(ByVal rutacn As String, ByVal ensayo As Long, ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer)
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim data As New DataTable


        cmd.CommandText = "UPDATE EnsayosPME " & _
                          "SET corte1 = " & corte1 & ", " & _
                          "corte2 = " & corte2 & ", " & _
                          "corte3 = " & corte3 & " " & _
                          "WHERE IdEnsayo = " & ensayo & ";"
        da.SelectCommand = cmd

        Try
            cn.Open()
            ' An IdEnsayo with no row updates nothing and raises no error. Because this is a Sub,
            ' the caller cannot tell that case apart from success.
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            ' Unlike the other methods here, this alert uses the Information icon and a bare
            ' message.
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Information, "Error")
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' corte is placed into the SQL as a column name, not as a value. It has to name a column of
    ''' EnsayosPME, such as corte2; any other text makes the query fail, and 0 is returned after the
    ''' alert.
    ''' </summary>
    Public Shared Function getCortePME(ByVal ruta As String, ByVal ensayo As Integer, ByVal corte As String) As Integer
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim result As Integer = 0
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT " & corte & " FROM EnsayosPME where IdEnsayo=" & ensayo

        Try
            'Creamos un comando para realizar la consulta
            cmd.Parameters.Clear()
            cn.Open()
            ' When no row matches, ExecuteScalar returns Nothing and CInt turns it into 0. A NULL
            ' cut point makes CInt throw, which also ends in 0.
            result = CInt(cmd.ExecuteScalar)
            cn.Close()

        Catch ex As Exception
            'Muestra alerta
            MsgBox("Se produjo un error al Obtener corte ensayos PME. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        'Retornamos la tabla
        Return result

    End Function

    ''' <summary>
    ''' The table name is built as PregAbtas followed by tipo. Only the test and question go in as
    ''' parameters.
    ''' </summary>
    Public Shared Function esPreguntaAbierta(ByVal tipo As String, ByVal pregunta As String, ByVal prueba As String, ByVal ruta As String) As Boolean
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim result As Boolean = False

        'Creamos una tabla para almacenar el resultado de la consulta
        Dim _data As New DataTable
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The answer is True when at least one row of that table matches both the test and the
        ' question.
        cmd.CommandText = "SELECT Pregunta FROM PregAbtas" & tipo & " where IdPrueba=@prueba and Pregunta=@pregunta"

        Try

            'Creamos un comando para realizar la consulta
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@prueba", prueba)
            cmd.Parameters.AddWithValue("@pregunta", pregunta)
            cn.Open()
            _data.Load(cmd.ExecuteReader)
            cn.Close()

        Catch ex As Exception
            cn.Close()
            ' Exit Function returns the Boolean default, False, and shows no alert. A query error
            ' therefore looks the same as a question that is not open.
            Exit Function
        End Try

        If _data.Rows.Count > 0 Then
            result = True
        End If
        Return result

    End Function

    Public Shared Function idrel_prueba(ByVal id As Integer, ByVal tipo As String, ByVal ruta As String) As Integer
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim result As String = "0"
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' An id of 0 skips the database entirely and returns 0.
        If id <> 0 Then
            Try
                ' The table name is Pruebas followed by tipo, so tipo chooses which test table is
                ' searched.
                cmd.CommandText = "SELECT IdRel" _
                                & " FROM Pruebas" & tipo & " WHERE IdPrueba=@id"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", id)

                If cn.State = ConnectionState.Closed Then cn.Open()

                ' When no test matches, ExecuteScalar returns Nothing and ToString throws. The
                ' Catch then shows the alert and returns 0, because result still holds "0".
                result = cmd.ExecuteScalar.ToString

            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()

                MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return CInt(result)
            End Try

            If cn.State = ConnectionState.Open Then cn.Close()
        End If

        Return CInt(result)

    End Function


    ''' <summary>
    ''' Finds the axis name of an OAE through RelEjesOAE. ExecuteScalar keeps only the first row
    ''' when several axes are linked.
    ''' </summary>
    Public Shared Function Eje_De_oae(ByVal OAE As Integer, ByVal rutacn As String) As String
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim eje As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            ' Joining OAE as well means a link whose IdOAE has no OAE row gives no result.
            ' eje_de_OAH_nombre skips that join.
            cmd.CommandText = "SELECT E.Nombre FROM OAE as O, Ejes as E, RelEjesOAE as R where R.IdEje=E.IdEje and R.IdOAE=O.IdOAE and O.IdOAE=@ind"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", OAE)

            If cn.State = ConnectionState.Closed Then cn.Open()

            ' The inner Try handles failures of the query itself, including a missing row where
            ' ToString on Nothing throws. The outer Try handles failures in setup and Open. Both
            ' paths return the empty eje.
            Try
                eje = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return eje
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return eje
        End Try

        Return eje
    End Function

    ''' <summary>
    ''' Returns the answer options of a question type. The first two entries are always "No Sabe/No
    ''' Responde" and "Nula", so column A of Tipos lands at index 2 and column J at index 11.
    ''' </summary>
    Public Shared Function GetOpcionesEncuesta(ByVal ruta As String, ByVal IdTipo As String) As String()
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Creamos una tabla para almacenar el resultado de la consulta
        Dim _data As New DataTable

        cmd.CommandText = "SELECT A, B, C, D, E, F, G, H, I, J FROM Tipos where IdTipo=@IdTipo"

        Try

            'Creamos un comando para realizar la consulta
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdTipo", IdTipo)
            cn.Open()
            _data.Load(cmd.ExecuteReader)
            cn.Close()

        Catch ex As Exception
            'Muestra alerta
            MsgBox("Se produjo un error al Obtener Tipo de pregunta de la encuesta. Error: " & _
                   ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' When the query fails, the caller still gets the two fixed options, followed by empty
            ' strings where the columns would be.
            Dim op0() As String = {"No Sabe/No Responde", "Nula", "", "", "", "", "", "", "", "", "", ""}
            cn.Close()
            Return op0
        End Try

        ' A type with no row in Tipos gets the same fallback array as a failed query, but without
        ' an alert.
        If _data.Rows.Count = 0 Then
            Return New String() {"No Sabe/No Responde", "Nula", "", "", "", "", "", "", "", "", "", ""}
        End If
        'Retornamos las opciones encontradas incluyendo el NS y NR
        Dim ops() As String = {"No Sabe/No Responde", "Nula", _
                               _data(0)(0).ToString, _
                               _data(0)(1).ToString, _
                               _data(0)(2).ToString, _
                               _data(0)(3).ToString, _
                               _data(0)(4).ToString, _
                               _data(0)(5).ToString, _
                               _data(0)(6).ToString, _
                               _data(0)(7).ToString, _
                               _data(0)(8).ToString, _
                               _data(0)(9).ToString}


        ' A NULL column becomes "" through DBNull.ToString, so options the type does not use come
        ' back as empty strings.
        Return ops
    End Function

    ''' <summary>
    ''' Reads the Opciones count of a type and converts it with CInt.
    ''' </summary>
    Public Shared Function GetCantidadOpcionesEncuesta(ByVal ruta As String, ByVal IdTipo As String) As Integer
        'Creamos una coneccion
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Creamos una tabla para almacenar el resultado de la consulta
        Dim _data As New DataTable

        cmd.CommandText = "SELECT Opciones FROM Tipos where IdTipo=@IdTipo"

        Try

            'Creamos un comando para realizar la consulta
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdTipo", IdTipo)
            cn.Open()
            ' No matching row makes ToString on Nothing throw. That failure, like a value CInt
            ' cannot convert, ends in the alert and a return of 0.
            Dim result As String = cmd.ExecuteScalar.ToString
            cn.Close()
            Return CInt(result)
        Catch ex As Exception
            'Muestra alerta
            MsgBox("Se produjo un error al Obtener Tipo de pregunta de la encuesta. Error: " & _
                   ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Groups DistribucionEncuesta by Tema and IdTipo. For example, questions 3, 4 and 7 under one
    ''' tema give desde 3, hasta 7 and Cantidad 3, so the range need not be contiguous.
    ''' </summary>
    Public Shared Function getTemas(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim data As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The left join keeps temas with no custom heading. The CASE makes Nombre fall back to
        ' Tema when Enunciado is NULL or empty.
        cmd.CommandText = "select A.Tema, A.IdTipo, A.desde, A.hasta, A.Cantidad, TemasEncPers.Enunciado, CASE WHEn Enunciado is null THEN A.Tema when Enunciado = '' then A.tema ELSE Enunciado END" & _
                          " AS 'Nombre' " & _
                          " from (SELECT R.Tema, R.IdTipo , min(R.Pregunta) as 'desde', max(R.Pregunta) as 'hasta', count(R.Tema) as 'Cantidad'" & _
                          " FROM DistribucionEncuesta R" & _
                          " WHERE R.IdEncuesta = @id" & _
                          " group by R.Tema, R.IdTipo) as A left join TemasEncPers on A.Tema = TemasEncPers.Tema and TemasEncPers.IdEncuesta=@id"
        cmd.Parameters.Clear()
        ' @id appears twice in the SQL, once in the inner WHERE and once in the join, and both
        ' take this single parameter.
        cmd.Parameters.AddWithValue("@id", id)

        da.SelectCommand = cmd

        Try

            da.Fill(data)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar llos temas de la Encuesta. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")

        End Try
        Return data
    End Function

    ''' <summary>
    ''' columnas and filtro are inserted into the SQL as they are. columnas follows R.Fecha, so it
    ''' must start with a comma, as in ", R.Grupo". filtro follows the IdEncuesta condition, so it
    ''' must start with AND or ORDER BY. Empty strings return only Respuesta and Fecha.
    ''' </summary>
    Public Shared Function getRespuestasTabla(ByVal rutacn As String, ByVal id As Long, ByVal columnas As String, ByVal filtro As String) As DataTable
        Dim data As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT R.Respuesta, R.Fecha " & columnas &
                          " FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id " & filtro

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)

        da.SelectCommand = cmd

        Try

            da.Fill(data)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas de los encuestados. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")

        End Try
        Return data
    End Function


    Public Shared Function GetGrupos(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim data As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Grupo is returned twice, as Id and as Grupo, once per distinct value and in ascending
        ' order.
        cmd.CommandText = "SELECT distinct R.Grupo as Id, R.Grupo " & _
                          " FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id ORDER BY R.Grupo"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)

        da.SelectCommand = cmd

        Try

            da.Fill(data)

        Catch ex As Exception
            ' This alert has only the error text, with no caption or icon.
            MsgBox(ErrorToString())

        End Try
        Return data
    End Function

    ''' <summary>
    ''' Gives the same rows as getRespuestasTabla called with empty columnas and filtro.
    ''' </summary>
    Public Shared Function getRespuestas(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim data As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT R.Respuesta, R.Fecha" & _
                          " FROM ResultadosEncuesta R WHERE R.IdEncuesta = @id"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)

        da.SelectCommand = cmd

        Try

            da.Fill(data)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas de los encuestados. Error: " & ErrorToString(), _
                   MsgBoxStyle.Critical, "Error")

        End Try
        Return data
    End Function

    ''' <summary>
    ''' Joins only Ejes and RelEjesOAE. An axis is therefore found from the link row alone, even
    ''' when no OAE row exists for that id.
    ''' </summary>
    Public Shared Function eje_de_OAH_nombre(ByVal OAE As Integer, ByVal rutacn As String) As String
        Dim eje As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cmd.CommandText = "select E.Nombre from Ejes E join RelEjesOAE R on E.IdEje=R.IdEje where R.IdOAE= @ind"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", OAE)

            If cn.State = ConnectionState.Closed Then cn.Open()

            Try
                eje = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return eje
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()

        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return eje
        End Try

        Return eje
    End Function

    ''' <summary>
    ''' The DataSet always holds two tables. Table 0 lists the OAEs of the units whose IdRel is
    ''' asig, and table 1 is filled only when IdGuia is not 0. Each OAE appears once per unit, so an
    ''' OAE in units 2 and 5 shows as "Nombre (Unidad 2)" and "Nombre (Unidad 5)".
    ''' </summary>
    Public Shared Function loadOAEDispGuia(ByVal rutacn As String, ByVal IdGuia As Integer, ByVal asig As Integer) As DataSet
        Dim data As New DataSet
        data.Tables.Add(New DataTable)
        data.Tables.Add(New DataTable)

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' With IdGuia 0 there is no guide to compare against, so every OAE of the subject with
        ' IdOAE above 1 goes into table 0.
        If IdGuia = 0 Then
            cmd.CommandText = "SELECT O.IdOAE, concat(O.Nombre ,' (Unidad ', U.Numero , ')') as 'Nombre'" & _
            " FROM Unidades as U join RelUnidadOAE as R on R.IdUnidad = U.IdUnidad join OAE as O on O.IdOAE=R.IdOAE" & _
            " where U.IdRel=@asig and O.IdOAE>1 order by O.Nombre, U.Numero"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)

            Try
                While cn.State <> ConnectionState.Closed
                    'wait
                End While
                cn.Open()
                data.Tables(0).Load(cmd.ExecuteReader)
                cn.Close()

            Catch ex As Exception
                'Muestra alerta
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), _
                       MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' On failure the DataSet is returned with table 0 holding whatever was loaded,
                ' usually nothing, and table 1 empty.
                Return data
            End Try
        Else
            ' The NOT IN subquery leaves out OAEs already linked to the guide, so table 0 holds
            ' only those still available to add.
            cmd.CommandText = "SELECT O.IdOAE, concat(O.Nombre ,' (Unidad ', U.Numero , ')') as 'Nombre'" & _
            " FROM Unidades as U join RelUnidadOAE as R on R.IdUnidad = U.IdUnidad join OAE as O on O.IdOAE=R.IdOAE and O.IdOAE not in (select IdOAE from RelGuiaOAE where IdGuia = @IdGuia)" & _
            " where U.IdRel=@asig and O.IdOAE>1  order by O.Nombre, U.Numero"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdGuia", IdGuia)
            cmd.Parameters.AddWithValue("@asig", asig)


            Try
                While cn.State <> ConnectionState.Closed
                    'wait
                End While
                cn.Open()
                data.Tables(0).Load(cmd.ExecuteReader)
                cn.Close()

            Catch ex As Exception
                'Muestra alerta
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), _
                       MsgBoxStyle.Critical, "Error")
                cn.Close()
                Return data
            End Try

            ' Table 1 lists the OAEs already in the guide. This query has no condition on @asig,
            ' so its rows are not limited to the subject's units, even though the parameter is
            ' added.
            cmd.CommandText = "SELECT O.IdOAE, concat(O.Nombre ,' (Unidad ', U.Numero , ')') as 'Nombre'" & _
           " FROM Unidades as U join RelUnidadOAE as R on R.IdUnidad = U.IdUnidad join OAE as O on O.IdOAE=R.IdOAE join RelGuiaOAE as RG on RG.IdGuia=@IdGuia and RG.IdOAE=R.IdOAE" & _
           " where O.IdOAE>1  order by O.Nombre, U.Numero"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdGuia", IdGuia)
            cmd.Parameters.AddWithValue("@asig", asig)

            Try
                While cn.State <> ConnectionState.Closed
                    'wait
                End While
                cn.Open()
                data.Tables(1).Load(cmd.ExecuteReader)
                cn.Close()

            Catch ex As Exception
                'Muestra alerta
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), _
                       MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' If this second load fails, table 0 is already filled and table 1 comes back
                ' empty.
                Return data
            End Try
        End If
        Return data
    End Function

End Class
