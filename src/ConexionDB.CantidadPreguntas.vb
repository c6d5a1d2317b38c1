' Read and write helpers on a MySQL database for test results, question counts, PTU taxonomy rows
' and the Jaldavia level settings. Every method except updateDB31 reuses the class-level cn, cmd
' and da. Each one points them at the connection string it receives, then replaces the command
' text and, in most methods, the parameters, so no call relies on settings left by an earlier one.
' PSUEsPSU and PTUEsPTU combine two of the count queries into a yes/no check. Failures are caught
' and usually shown in a message box, and the caller gets a default value instead: an empty or
' partial DataTable, 0 or False.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Lists the students of one course who took test IdPrueba, with their rounded B, M and O
    ''' counts and Rendimiento, the B share of B+M+O as a whole percentage (B=30, M=10, O=10 gives
    ''' 60). Four single-character checks on the Respuesta string each give 1 or 0, and suma adds
    ''' them. The outer query keeps only rows with suma of 2 or more and sorts by suma, highest
    ''' first, so the inner ORDER BY does not decide the final order. Example: a student matching at
    ''' positions 15 and 18 only has suma 2 and is kept.
    ''' </summary>
    Public Shared Function loadAlumnos2CursosDeColegiosPruebaordenPuntajesobre2(rutacn As String, IdPrueba As Long, IdCurso As Long, Descuento As Integer) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' SUBSTRING positions are 1-based, so position 15 is the fifteenth character of Respuesta.
        ' A shorter string returns an empty substring, which scores 0.
        cmd.CommandText = "select Alumno, B, M, O , Rendimiento, p15, p18,p19,p20, (p15+p18+p19+p20) as suma from (SELECT DISTINCT Al.Nombre as Alumno,ROUND(R.B) as B,ROUND(R.M) as M,ROUND(R.O) as O,R.Nota as Nota, (ROUND((R.B*100)/(R.B+R.M+R.O),0)) as Rendimiento, 
        (CASE WHEN SUBSTRING(R.Respuesta, 15, 1) = 'c' THEN 1 ELSE 0 END) as p15,
        CASE WHEN SUBSTRING(R.Respuesta, 18, 1) = 'd' THEN 1 ELSE 0 END as p18,
        CASE WHEN SUBSTRING(R.Respuesta, 19, 1) = 'a' THEN 1 ELSE 0 END as p19,
        CASE WHEN SUBSTRING(R.Respuesta, 20, 1) = 'c' THEN 1 ELSE 0 END as p20
         FROM ResultadosCurr R INNER JOIN (select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN PruebasCurr P ON P.IdPrueba = R.IdPrueba inner join Alumnos as Al on Al.IdAlumno=RA.IdAlumno WHERE P.IdPrueba = @id and RA.IdCurso=@IdCurso order by Al.Nombre) as AAA where (p15+p18+p19+p20) >1 order by suma DESC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IdPrueba)
        cmd.Parameters.AddWithValue("@IdCurso", IdCurso)
        da.SelectCommand = cmd
        Try
            ' Fill opens and closes cn itself. On error the message is shown and dt comes back
            ' empty or partly filled.
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns the same student columns as the query above, for every student of the course, with
    ''' no answer-position filter, sorted by name. DISTINCT removes the repeats that arise when
    ''' RelAlumCur links a student to the course more than once.
    ''' </summary>
    Public Shared Function loadAlumnos2CursosDeColegiosPrueba(rutacn As String, IdPrueba As Long, IdCurso As Long, Descuento As Integer) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT Al.Nombre as Alumno,ROUND(R.B) as B,ROUND(R.M) as M,ROUND(R.O) as O,R.Nota as Nota, (ROUND((R.B*100)/(R.B+R.M+R.O),0)) as Rendimiento FROM ResultadosCurr R INNER JOIN (select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN PruebasCurr P ON P.IdPrueba = R.IdPrueba inner join Alumnos as Al on Al.IdAlumno=RA.IdAlumno WHERE P.IdPrueba = @id and RA.IdCurso=@IdCurso order by Al.Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IdPrueba)
        cmd.Parameters.AddWithValue("@IdCurso", IdCurso)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the highest PC stored in AnnoPSU for one essay and year. An empty match makes max()
    ''' return NULL, the conversion to Integer then throws, and the Catch shows the message and
    ''' returns 0.
    ''' </summary>
    Public Shared Function CantidadPreguntasEnsayoAnno(rutacn As String, anno As Integer, idensayo As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Both values are Integers turned into text, so no parameters are needed here. The
        ' parameters from the previous call stay on cmd but are not referenced by this text.
        cmd.CommandText = "SELECT max(PC) FROM AnnoPSU where IdEnsayo = " & idensayo.ToString() & " and Anno=" & anno.ToString() & ""
        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo maximo preguntas del ensayo. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Same lookup as CantidadPreguntasEnsayoAnno, run against AnnoPTU, with the same NULL-to-0
    ''' behavior.
    ''' </summary>
    Public Shared Function CantidadPreguntasEnsayoAnnoPTU(rutacn As String, anno As Integer, idensayo As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT max(PC) FROM AnnoPTU where IdEnsayo = " & idensayo.ToString() & " and Anno=" & anno.ToString() & ""
        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo maximo preguntas del ensayo. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' True when the PregME stored for the test equals the highest PC of its year and essay, or
    ''' when PregME is 0. Example: 65 and 65 gives True, 65 and 80 gives False, and 0 with anything
    ''' gives True. The cn and cmd setup here is replaced by the two calls, which each set their own
    ''' command.
    ''' </summary>
    Public Shared Function PSUEsPSU(rutacn As String, IdPrueba As Integer) As Boolean
        Dim resultado As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' A missing PruebasPSU row makes ExecuteScalar return Nothing, which converts to 0, so a
        ' test with no row is also accepted by the 0 branch below.
        Dim preguntasPruebaSegunensayo As Integer = CantidadPreguntasPruebaPSUSegunEnsayo(rutacn, IdPrueba)
        Dim preguntasPrueba As Integer = CantidadPreguntasPruebaPSU(rutacn, IdPrueba)

        If preguntasPruebaSegunensayo = preguntasPrueba Then
            resultado = True
        ElseIf preguntasPruebaSegunensayo = 0 Then 'este evento debe suceder en el caso que el archivo no tenga el anno correspondiente agregado
            resultado = True
        End If

        resultado = resultado
        Return resultado
    End Function

    ''' <summary>
    ''' The PTU counterpart of PSUEsPSU: it compares PruebasPTU.PregME with the highest AnnoPTU PC
    ''' and accepts equal values or a PregME of 0.
    ''' </summary>
    Public Shared Function PTUEsPTU(rutacn As String, IdPrueba As Integer) As Boolean
        Dim resultado As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim preguntasPruebaSegunensayo As Integer = CantidadPreguntasPruebaPTUSegunEnsayo(rutacn, IdPrueba)
        Dim preguntasPrueba As Integer = CantidadPreguntasPruebaPTU(rutacn, IdPrueba)

        If preguntasPruebaSegunensayo = preguntasPrueba Then
            resultado = True
        ElseIf preguntasPruebaSegunensayo = 0 Then 'este evento debe suceder en el caso que el archivo no tenga el anno correspondiente agregado
            resultado = True
        End If

        resultado = resultado
        Return resultado
    End Function

    ''' <summary>
    ''' A missing row yields 0 with no message. A NULL PregME fails the Integer conversion, which
    ''' shows the message and also returns 0.
    ''' </summary>
    Public Shared Function CantidadPreguntasPruebaPSUSegunEnsayo(rutacn As String, idPrueba As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT PregME FROM PruebasPSU where IdPrueba = " & idPrueba.ToString()

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo cantidad de preguntas de Prueba PSU. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function


    Public Shared Function CantidadPreguntasPruebaPTUSegunEnsayo(rutacn As String, idPrueba As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT PregME FROM PruebasPTU where IdPrueba = " & idPrueba.ToString()

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo cantidad de preguntas de Prueba PTU. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' The join matches AnnoPSU rows on the test's Anno and IdEnsayo. The result is the highest PC
    ''' for that year and essay, and NULL, reported and turned into 0, when no year row matches.
    ''' </summary>
    Public Shared Function CantidadPreguntasPruebaPSU(rutacn As String, idPrueba As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT max(PC) FROM AnnoPSU inner join PruebasPSU as P on P.IdPrueba = " & idPrueba.ToString() & " and P.Anno=AnnoPSU.Anno and P.IdEnsayo=AnnoPSU.IdEnsayo"
        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo cantidad de preguntas de Prueba PSU. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' PTU version of the join above, with the same NULL handling.
    ''' </summary>
    Public Shared Function CantidadPreguntasPruebaPTU(rutacn As String, idPrueba As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT max(PC) FROM AnnoPTU inner join PruebasPTU as P on P.IdPrueba = " & idPrueba.ToString() & " and P.Anno=AnnoPTU.Anno and P.IdEnsayo=AnnoPTU.IdEnsayo"
        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error obteniendo cantidad de preguntas de Prueba PTU. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function


    ''' <summary>
    ''' Returns the IdPruebaOnline linked to a PSU test, or 0 when there is no such row. Errors are
    ''' swallowed without a message, so 0 also stands for a failed query.
    ''' </summary>
    Public Shared Function IdPruebaOnlineDePSU(rutacn As String, idPrueba As Integer) As Integer
        Dim resultado As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' TipoPrueba is fixed to 'PSU', so PTU tests never match here.
        cmd.CommandText = "SELECT IdPruebaOnline FROM PruebaOnline where IdPrueba=" & idPrueba & " and TipoPrueba ='PSU'"
        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try


        Return resultado
    End Function

    ''' <summary>
    ''' Returns the IdEjes of the row this call inserted, read with LAST_INSERT_ID on the same
    ''' connection. If the insert fails, a message is shown and 0 is returned.
    ''' </summary>
    Public Shared Function InsertEjePtu(rutacn As String, Nombre As String, IdEnsayo As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Only Nombre is bound as a parameter. IdEnsayo is an Integer joined into the text, so it
        ' cannot alter the statement's shape.
        cmd.CommandText = "INSERT INTO EjesPTU(Nombre, IdEnsayo) VALUES (@Nombre, " & IdEnsayo & "); SELECT LAST_INSERT_ID()"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", Nombre.ToString())

        Dim resultado As Integer

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error insertando eje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try

        resultado = resultado
        Return resultado
    End Function


    ''' <summary>
    ''' Uses the same insert-and-read-id pattern on HabilidadesPTU and IdHabilidades, under the same
    ''' rules.
    ''' </summary>
    Public Shared Function InsertHabilidadPtu(rutacn As String, Nombre As String, IdEnsayo As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' The new Nombre parameter replaces the one left by any earlier call because Parameters is
        ' cleared first.
        cmd.CommandText = "INSERT INTO HabilidadesPTU(Nombre, IdEnsayo) VALUES (@Nombre, " & IdEnsayo & "); SELECT LAST_INSERT_ID()"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", Nombre.ToString())

        Dim resultado As Integer

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error insertando habilidad. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try

        resultado = resultado
        Return resultado
    End Function


    ''' <summary>
    ''' Uses the same insert-and-read-id pattern on AreasPTU and IdArea. IdEjes links the area to an
    ''' axis row.
    ''' </summary>
    Public Shared Function InsertAreaPtu(rutacn As String, Nombre As String, IdEjes As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' IdEjes would normally come from the value returned by InsertEjePtu, which is 0 when that
        ' insert failed.
        cmd.CommandText = "INSERT INTO AreasPTU(Nombre, IdEjes) VALUES (@Nombre, " & IdEjes & "); SELECT LAST_INSERT_ID()"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", Nombre.ToString())

        Dim resultado As Integer

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error insertando area. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try

        resultado = resultado
        Return resultado
    End Function


    ''' <summary>
    ''' Uses the same insert-and-read-id pattern on OAHPTU and IdOAH, linked through IdHabilidad.
    ''' </summary>
    Public Shared Function InsertOAHPtu(rutacn As String, Nombre As String, IdHabilidad As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' IdHabilidad pairs with the id returned by InsertHabilidadPtu, so habilidades are
        ' inserted before their OAH rows.
        cmd.CommandText = "INSERT INTO OAHPTU(Nombre, IdHabilidad) VALUES (@Nombre, " & IdHabilidad & "); SELECT LAST_INSERT_ID()"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", Nombre.ToString())

        Dim resultado As Integer

        Try
            cn.Open()
            resultado = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error insertando OAH. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try

        resultado = resultado
        Return resultado
    End Function

    ''' <summary>
    ''' Counts the students of one course in one of four bands of B*100/puntajeMaximo: below Corte1,
    ''' from Corte1 to below corte2, from corte2 to below corte3, and corte3 or above. Example:
    ''' puntajeMaximo 80 and B=50 gives 62.5; with cuts 40, 60 and 80 that student lands in Nivel3.
    ''' The cuts must rise in order, or a middle band can never match. total counts non-null B, so
    ''' it equals the band sum.
    ''' </summary>
    Public Shared Function NivelesJaldaviaCursos(ruta As String, TipoPrueba As String, IdPrueba As String, Idcurso As String, puntajeMaximo As Integer, Corte1 As Integer, corte2 As Integer, corte3 As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' TipoPrueba is joined into the table name, so "Curr" reads ResultadosCurr. count() skips
        ' the NULL from each ELSE branch, which makes every CASE count only its matches.
        cmd.CommandText = "Select count( CASE WHEN (B*100/" & puntajeMaximo & ") < " & Corte1 & " then 1 else null end) as Nivel1, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= " & Corte1 & " AND (B*100/" & puntajeMaximo & ") < " & corte2 & " then 1 else null end) as Nivel2, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= " & corte2 & " AND (B*100/" & puntajeMaximo & ") < " & corte3 & " then 1 else null end) as Nivel3, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= " & corte3 & " then 1 else null end) as Nivel4, count(B) as total FROM Resultados" & TipoPrueba & " R inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno inner join Cursos CU on CU.IdCurso = AC.IdCurso where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Reads the JaldaviaEduca flag for client IdBd from the master database in rutamaster, not
    ''' from a caller-supplied string. It opens cn only when it is closed.
    ''' </summary>
    Public Shared Function ActivoModuloJaldaviaEduca(IdBd As Integer) As Boolean
        Dim resultado As Boolean = False
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try

            cmd.CommandText = "SELECT JaldaviaEduca FROM Clientes WHERE IdCliente=@IdCliente"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCliente", IdBd)

            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            Try
                ' A missing row gives Nothing, and ToString on it throws. That error, or a value
                ' CBool cannot convert, is caught here and returns False with no message.
                resultado = CBool(cmd.ExecuteScalar().ToString())
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                Return resultado
            End Try

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            ' Only failures outside the read, such as opening the connection, reach this message.
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Returns every row and column of Config. The local Corte1 and Corte2 strings play no part in
    ''' the result.
    ''' </summary>
    Public Shared Function LoadConfigJaldavia(rutacn As String) As DataTable
        Dim Corte1 As String = ""
        Dim Corte2 As String = ""
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT * FROM Config"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' The UPDATE has no WHERE clause, so the same cut and text values are written to every row of
    ''' Config. The success message appears only after ExecuteNonQuery returns without error.
    ''' </summary>
    Public Shared Sub GuardarConfiguracionJaldavia(rutacn As String, corte1 As Integer, corte2 As Integer, corte3 As Integer, texto1 As String, texto2 As String, texto3 As String, texto4 As String, texto5 As String, texto6 As String, texto7 As String, texto8 As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Config SET Corte1 = @Corte1, Corte2 = @Corte2, Corte3 = @Corte3, Texto1 = @Texto1, Texto2 = @Texto2, Texto3 = @Texto3, Texto4 = @Texto4, Texto5 = @Texto5, Texto6 = @Texto6, Texto7 = @Texto7, Texto8 = @Texto8"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Corte1", corte1)
        cmd.Parameters.AddWithValue("@Corte2", corte2)
        cmd.Parameters.AddWithValue("@Corte3", corte3)
        cmd.Parameters.AddWithValue("@Texto1", texto1)
        cmd.Parameters.AddWithValue("@Texto2", texto2)
        cmd.Parameters.AddWithValue("@Texto3", texto3)
        cmd.Parameters.AddWithValue("@Texto4", texto4)
        cmd.Parameters.AddWithValue("@Texto5", texto5)
        cmd.Parameters.AddWithValue("@Texto6", texto6)
        cmd.Parameters.AddWithValue("@Texto7", texto7)
        cmd.Parameters.AddWithValue("@Texto8", texto8)

        Try
            cn.Open()

            cmd.ExecuteNonQuery()
            cn.Close()
            MsgBox("Cambios guardados exitosamente", vbInformation, "Exito")
        Catch ex As Exception
            MsgBox("Se produjo un error al guardar los cambios. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the cognitive skills of one subject, sorted by name. The reader is fully loaded into
    ''' dt before cn closes, and an error leaves the table empty or partly filled.
    ''' </summary>
    Public Shared Function loadHabilidadesCognitivasTodas(rutacn As String, IdAsignatura As Integer) As DataTable

        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT H.IDHabilidadCognitiva, H.Nombre FROM HabilidadCognitiva H WHERE H.IdAsignatura=@IdAsignatura ORDER BY Nombre ASC"

        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdAsignatura", IdAsignatura)
            cn.Open()
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Returns each answer string with its Forma, IdAlumno and student name, for one test and one
    ''' course. tipoPrueba picks the Resultados table by suffix. Here RelAlumCur is joined directly,
    ''' so DISTINCT is what removes the repeats from duplicate course links.
    ''' </summary>
    Public Shared Function LoadRespuestasAlumnosCurso(rutacn As String, tipoPrueba As String, idPrueba As Integer, idCurso As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & tipoPrueba & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"

        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@prueba", idPrueba)
            cmd.Parameters.AddWithValue("@curso", idCurso)
            cn.Open()
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Uses its own connection, command and adapter, not the shared ones, so it does not change the
    ''' state that other methods in this class leave behind. The left join keeps every RelAsigGrad
    ''' row, and isnull(Horas) selects those with no Horas value; each such IdRel then gets an hours
    ''' row with Horas set to 1.
    ''' </summary>
    Public Shared Sub updateDB31(rutacn As String)
        Dim cn1 As New MySqlConnection
        Dim cmd1 As New MySqlCommand
        Dim da1 As New MySqlDataAdapter
        cn1.ConnectionString = rutacn
        cmd1.Connection = cn1
        cmd1.CommandTimeout = 999999
        Dim dt1 As New DataTable

        cmd1.CommandText = "select * from (SELECT A.IdRel, B.Horas FROM RelAsigGrad as A left join PLAN_CantidadHorasSemanales as B on A.IdRel=B.IdRel) as C where isnull(Horas)"
        cmd1.Parameters.Clear()
        ' If this read fails, dt1 stays empty and the loop below inserts nothing.
        Try

            cn1.Open()
            dt1.Load(cmd1.ExecuteReader)
            cn1.Close()

        Catch ex As Exception

            cn1.Close()
        End Try


        ' Each insert opens and closes cn1 on its own. A failed row is skipped silently and the
        ' loop moves on to the next IdRel.
        For i = 0 To dt1.Rows.Count - 1
            cn1.ConnectionString = rutacn
            cmd1.Connection = cn1
            cmd1.CommandTimeout = 999999

            cmd1.CommandText = "INSERT INTO PLAN_CantidadHorasSemanales (IdRel,Horas) VALUES (@IdRel,@Horas)"
            cmd1.Parameters.Clear()
            ' The IdRel is passed as text taken from the first column of the read.
            cmd1.Parameters.AddWithValue("@IdRel", dt1.Rows(i)(0).ToString)
            cmd1.Parameters.AddWithValue("@Horas", 1)
            Try

                cn1.Open()
                cmd1.ExecuteNonQuery()
                cn1.Close()

            Catch ex As Exception

                cn1.Close()
            End Try
        Next


    End Sub

End Class
