#Region "Directrices de Importación"
Imports MySql.Data.MySqlClient
#End Region

Partial Public Class ConexionDB

    'Permite cargar la tabla de conversión de puntajes PSU correspondiente a una prueba
    'Como parámetros se acogen la ruta de la cadena de conexión y la estructura que identifica a la prueba
    'Devuelve un arreglo con la tabla de conversión
    Public Shared Function loadConvPSU(ByVal rutacn As String, ByVal prueba As Estructuras.Prueba) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds, so 999999 is about 11.5 days, which in practice means no
        ' limit.
        cmd.CommandTimeout = 999999
        ' Only "PTU" reads the PTU tables. Every other type, including non-PSU ones, reads the PSU
        ' tables.
        If prueba.Tipo = "PTU" Then
            cmd.CommandText = "SELECT A.PC, A.PS, A.P FROM AnnoPTU A INNER JOIN PruebasPTU P ON A.Anno = P.Anno WHERE A.IdEnsayo = P.IdEnsayo AND P.IdPrueba = @prueba ORDER BY A.PC ASC"
        Else
            cmd.CommandText = "SELECT A.PC, A.PS, A.P FROM AnnoPSU A INNER JOIN PruebasPSU P ON A.Anno = P.Anno WHERE A.IdEnsayo = P.IdEnsayo AND P.IdPrueba = @prueba ORDER BY A.PC ASC"
        End If
        ' The command is shared, so parameters left over from the previous call must be cleared
        ' before adding new ones.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", prueba.Id)
        da.SelectCommand = cmd
        Try
            ' On failure the message is shown and an empty or partial table is returned, so
            ' callers get no exception.
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar la tabla de conversión de puntajes PSU correspondiente. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return tabla
    End Function

    'Permite cargar la tabla de conversión de puntajes PSU correspondiente a un ensayo
    'Como parámetros se acogen la ruta de la cadena de conexión, el identificador del ensayo y el año
    'Devuelve un arreglo con la tabla de conversión
    Public Shared Function loadConvPSU(ByVal rutacn As String, ByVal ensayo As Integer, ByVal año As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.PC, A.PS, A.P FROM AnnoPSU A WHERE A.IdEnsayo = @ensayo AND A.Anno = @año ORDER BY A.PC ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        cmd.Parameters.AddWithValue("@año", año)
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar la tabla de conversión de puntajes PSU correspondiente. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return tabla
    End Function

    'Permite cargar la tabla de conversión de puntajes PTU correspondiente a un ensayo
    'Como parámetros se acogen la ruta de la cadena de conexión, el identificador del ensayo y el año
    'Devuelve un arreglo con la tabla de conversión
    Public Shared Function loadConvPTU(ByVal rutacn As String, ByVal ensayo As Integer, ByVal año As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.PC, A.PS, A.P FROM AnnoPTU A WHERE A.IdEnsayo = @ensayo AND A.Anno = @año ORDER BY A.PC ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        cmd.Parameters.AddWithValue("@año", año)
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar la tabla de conversión de puntajes PTU correspondiente. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return tabla
    End Function

    'Permite cargar las notas obtenidas por los alumnos en una prueba determinada
    'Como parámetros se acogen la ruta de la cadena de conexión y la estructura que identifica a la prueba
    'Devuelve un arreglo con las notas de cada alumno
    Public Shared Function loadRes(ByVal rutacn As String, ByVal prueba As Estructuras.Prueba) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The table name is built from Tipo, so Tipo must match an existing Resultados table.
        ' These types return Nota, SIMCE returns P, Base returns Respuesta and any other type
        ' returns PS.
        If prueba.Tipo = "Curr" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "TP" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Or prueba.Tipo = "Test" Then
            cmd.CommandText = "SELECT A.Nombre, R.Nota FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        ElseIf prueba.Tipo = "SIMCE" Then
            cmd.CommandText = "SELECT A.Nombre, R.P FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        ElseIf prueba.Tipo = "Base" Then
            cmd.CommandText = "SELECT A.Nombre, R.Respuesta FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        Else
            cmd.CommandText = "SELECT A.Nombre, R.PS FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba.Id)
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar el resumen de las correcciones realizadas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return tabla
    End Function

    'Permite cargar las notas obtenidas por los alumnos en una prueba determinada
    'Como parámetros se acogen la ruta de la cadena de conexión, el tipo y el identificador de la prueba
    'Devuelve un arreglo con las notas de cada alumno
    Public Shared Function loadResAlcalde(ByVal rutacn As String, ByVal tipo As String, ByVal IDP As Long) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Unlike loadRes, Base is not listed here, so it returns the PS column.
        If tipo = "Curr" Or tipo = "Universitario" Or tipo = "TP" Or tipo = "Diag" Or tipo = "Libre" Or tipo = "PME" Or tipo = "Test" Then
            cmd.CommandText = "SELECT A.Nombre, R.Nota FROM Resultados" & tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        ElseIf tipo = "SIMCE" Then
            cmd.CommandText = "SELECT A.Nombre, R.P FROM Resultados" & tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        Else
            cmd.CommandText = "SELECT A.Nombre, R.PS FROM Resultados" & tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDP)
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar el resumen de las correcciones realizadas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return tabla
    End Function

    'Permite recalcular los resultados para cada alumno en una prueba determinada
    'Como parámetros se acogen la ruta de la cadena de conexión, la matriz de ponderadores, el listado de respuestas 
    'correctas para cada segmento, la estructura que identifica a la prueba y los valores de la conversión de notas
    Public Shared Sub updateCorr(ByVal rutacn As String, ByVal matriz() As DataTable, ByVal correctas() As DataTable, ByVal prueba As Estructuras.Prueba, ByVal c1 As Decimal, ByVal c2 As Decimal)
        'Se crean las conexiones con la BBDD a traves de MySQL
        Dim cn As New MySqlConnection()
        ' These local objects hide the shared fields. loadConvPSU, called inside the loop,
        ' rewrites the shared command's text and parameters, so the UPDATE built here must live on
        ' its own command.
        Dim cmd As New MySqlCommand()
        Dim da As New MySqlDataAdapter()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Se cargan los resultados para la prueba seleccionada
        cmd.CommandText = "SELECT IdAlumno, Forma, Respuesta, Fecha FROM Resultados" & prueba.Tipo & " WHERE IdPrueba = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba.Id)
        da.SelectCommand = cmd
        Dim dt_res As New DataTable
        Try
            da.Fill(dt_res)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas almacenadas de los alumnos evaluados. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' If the answers cannot be loaded, nothing is recalculated or written.
            Exit Sub
        End Try

        'Se recalculan y actualizan resultados para todos los alumnos evaluados en la prueba seleccionada
        For i As Integer = 0 To dt_res.Rows.Count - 1
            ' This score passes 0 where the performance score below passes prueba.desc, so pc and
            ' the score behind p differ whenever desc is not zero.
            Dim pc As Decimal = Funciones.Puntaje(matriz, correctas, CInt(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(1)), dt_res.AsEnumerable.ElementAtOrDefault(i).Item(2).ToString, 0, prueba.PtjeAbtas(rutacn, CLng(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(0))))
            ' The conversion table is reloaded for every student through the shared command. When
            ' PSUEsPSU or PTUEsPTU returns False, it is adjusted with ajusteMini using column 4 of
            ' the first row of getDatos.
            Dim psu As DataTable = loadConvPSU(rutacn, prueba)
            If prueba.Tipo = "PSU" Then
                If PSUEsPSU(rutacn, prueba.Id) = False Then
                    psu = Funciones.ajusteMini(psu, CInt(prueba.getDatos(rutacn).AsEnumerable.ElementAtOrDefault(0).Item(4)))
                End If
            End If
            If prueba.Tipo = "PTU" Then
                If PTUEsPTU(rutacn, prueba.Id) = False Then
                    psu = Funciones.ajusteMini(psu, CInt(prueba.getDatos(rutacn).AsEnumerable.ElementAtOrDefault(0).Item(4)))
                End If
            End If
            Dim ps As DataTable = Funciones.ResPSU(pc, psu)
            Dim resps As DataTable = Funciones.DistResp(correctas, CInt(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(1)), dt_res.AsEnumerable.ElementAtOrDefault(i).Item(2).ToString, matriz, prueba.PtjeAbtasTodas(rutacn, CLng(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(0))), prueba.loadInfoAbtas(rutacn, False))
            Dim p As Decimal = Funciones.Rendimiento(Funciones.Puntaje(matriz, correctas, CInt(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(1)), dt_res.AsEnumerable.ElementAtOrDefault(i).Item(2).ToString, prueba.desc, prueba.PtjeAbtas(rutacn, CLng(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(0)))), Funciones.PuntajeTotal(matriz, correctas, prueba.PtjeAbtas(rutacn)))
            ' CInt rounds any fractional notamin before it reaches Nota.
            Dim nota As Decimal = Funciones.Nota(p, prueba.p4, prueba.p7, CInt(prueba.notamin))
            Dim simce As Integer = Funciones.ResSIMCE(p)
            ' This list includes TP and Universitario but not Test, so Test falls into the last
            ' branch and also gets PC, PS and P written.
            If prueba.Tipo = "TP" Or prueba.Tipo = "Curr" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Then
                cmd.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota WHERE IdPrueba = @id AND IdAlumno = @idal"
            ElseIf prueba.Tipo = "SIMCE" Then
                cmd.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota, P = @p WHERE IdPrueba = @id AND IdAlumno = @idal"
            Else
                cmd.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota, PC = @pc, PS = @ps, P = @p WHERE IdPrueba = @id AND IdAlumno = @idal"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", prueba.Id)
            ' The positions of dt_res are fixed by the SELECT above: Item(0) is IdAlumno, Item(1)
            ' is Forma and Item(2) is Respuesta. Keep that column order if the query changes.
            cmd.Parameters.AddWithValue("@idal", dt_res.AsEnumerable.ElementAtOrDefault(i).Item(0))
            ' The first row of resps is read by position. Columns 0 to 5 go to B, M, O, PPon, PCer
            ' and PAb in that order.
            cmd.Parameters.AddWithValue("@b", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(0)))
            cmd.Parameters.AddWithValue("@m", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(1)))
            cmd.Parameters.AddWithValue("@o", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(2)))
            cmd.Parameters.AddWithValue("@PPon", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(3)))
            cmd.Parameters.AddWithValue("@PCer", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(4)))
            cmd.Parameters.AddWithValue("@PAb", CDec(resps.AsEnumerable.ElementAtOrDefault(0).Item(5)))
            cmd.Parameters.AddWithValue("@nota", nota)
            cmd.Parameters.AddWithValue("@pc", pc)
            cmd.Parameters.AddWithValue("@ps", ps.AsEnumerable.ElementAtOrDefault(0).Item(0))
            ' For SIMCE, P holds ResSIMCE(p). For the other types it holds the second column of
            ' the first converted row, while PS takes the first.
            If prueba.Tipo = "SIMCE" Then
                cmd.Parameters.AddWithValue("@p", simce)
            Else
                cmd.Parameters.AddWithValue("@p", ps.AsEnumerable.ElementAtOrDefault(0).Item(1))
            End If
            Try
                ' Each student's UPDATE opens, runs and closes on its own, with no transaction. On
                ' the first failure Exit For stops the loop: earlier students keep their new
                ' values and later ones keep the old.
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar las correcciones. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' The connection is closed here as well, so a failed update does not leave it
                ' open.
                cn.Close()
                Exit For
            End Try
            ' As addCorr does, the student's level history is rebuilt from the stored date.
            If prueba.Tipo <> "PME" And prueba.Tipo <> "PTU" And prueba.Tipo <> "Universitario" Then updateClasCorr(rutacn, c1, c2, CInt(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(0)), prueba.Asig, prueba.Tipo, CDate(dt_res.AsEnumerable.ElementAtOrDefault(i).Item(3)))
        Next
    End Sub

    'Permite cargar los resultados obtenidos por los alumnos en una prueba determinada
    'Como parámetros se acogen la ruta de la cadena de conexión, la estructura que identifica a la prueba, el identificador de la 
    'relación alumno-curso-año y el nivel de agrupación de resultados
    'Devuelve un arreglo con los resultados de cada alumno
    Public Shared Function getResultados(ByVal rutacn As String, ByVal prueba As Estructuras.Prueba, ByVal rel As Integer, ByVal nivel As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The casts give the placeholder columns (Puntaje, Rend. (%), Logro, Nivel, Cerradas,
        ' Abiertas) their DataTable types. Values written later then go in as decimal, integer or
        ' text. They start as zero or empty.
        If prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Or prueba.Tipo = "Test" Then
            If prueba.Tipo = "Test" Then
                ' For Test, nivel only decides whether Nivel comes from RA.IdNivel. Neither query
                ' filters by rel.
                If nivel = 0 Then
                    ' DISTINCT removes only rows that match in every column. A student in two
                    ' RelAlumCur rows with different IdCurso still appears twice.
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
                Else
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, RA.IdNivel AS Nivel FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
                End If
            Else
                If nivel = 0 Then
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel, CAST('0' AS DECIMAL(6,3)) AS Cerradas, CAST('0' AS DECIMAL(6,3)) AS Abiertas FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
                Else
                    ' Here rel is matched against RA.IdRel. In the SIMCE and PSU branches it is
                    ' matched against D.IdEnsayo, so its meaning depends on the type.
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, RA.IdNivel AS Nivel, CAST('0' AS DECIMAL(6,3)) AS Cerradas, CAST('0' AS DECIMAL(6,3)) AS Abiertas FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id AND RA.IdRel = @rel ORDER BY A.Nombre ASC"
                End If
            End If
        ElseIf prueba.Tipo = "SIMCE" Then
            If nivel = 0 Then
                ' The column order differs from the other branches: SIMCE comes before IdCurso and
                ' Nota after IdNivel. Callers reading by position must follow the type.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS SIMCE, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel, CAST('0' AS DECIMAL(6,3)) AS Cerradas, CAST('0' AS DECIMAL(6,3)) AS Abiertas FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
            Else
                ' The last IdNivel has no Nivel alias, so a lookup by the name Nivel works only in
                ' the nivel = 0 query.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS SIMCE, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno, A.Rut, CAST('' AS CHAR(100)) AS Logro, RA.IdNivel, CAST('0' AS DECIMAL(6,3)) AS Cerradas, CAST('0' AS DECIMAL(6,3)) AS Abiertas FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN DistEnsayosSIMCE D ON RA.IdRel = D.IdRel WHERE D.IdEnsayo = @rel AND R.IdPrueba = @id ORDER BY A.Nombre ASC"
            End If
        Else
            If nivel = 0 Then
                ' For PSU-type tests Puntaje is an integer, not a decimal, and P and PS come back
                ' as Percentil and PSU.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, CAST('0' AS SIGNED) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS Percentil, R.PS AS PSU, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno, A.Rut, CAST('0' AS SIGNED) AS Nivel FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
            Else
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, CAST('0' AS SIGNED) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS Percentil, R.PS AS PSU, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno, A.Rut, RA.IdNivel FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN DistEnsayosPSU D ON RA.IdRel = D.IdRel WHERE D.IdEnsayo = @rel AND R.IdPrueba = @id ORDER BY A.Nombre ASC"
            End If
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba.Id)
        cmd.Parameters.AddWithValue("@rel", rel)
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar el resumen de las correcciones realizadas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' On failure the table is returned without making its columns writable.
            Return tabla
        End Try
        ' Every column is made writable so callers can fill in the placeholder columns after the
        ' load.
        For Each col As DataColumn In tabla.Columns
            col.ReadOnly = False
        Next

        Return tabla
    End Function
End Class
