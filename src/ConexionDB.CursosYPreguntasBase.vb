' Reads and updates question-bank and course data in a MySQL database, and each method rebuilds
' the shared cmd from the connection string rutacn before running its query. Several methods
' splice the tipo argument into table names, so one method serves a whole family of tables, such
' as DistribucionPrueba plus a suffix. preguntasBase, getOrdenAlt and getCursos return tables or
' arrays, while updateDifPreg recomputes DificultadM for every question of a test from stored
' answers. Each call overwrites cmd's text and parameters, so calls must not run concurrently.
' Errors are shown in a message box and a partial or default result is returned instead of thrown.
Imports MySql.Data.MySqlClient
Imports System.ComponentModel

Partial Public Class ConexionDB

    Public Shared Function preguntasBase(ByVal rutacn As String, ByVal tipo As String, ByVal id As Integer) As DataTable
        Dim dt As New DataTable
        ' These tipo values skip the database entirely and yield an empty table with the same four
        ' typed columns the query would produce, so callers can read Pregunta, IdPregunta,
        ' Dificultad and DificultadM by name either way.
        If tipo = "Libre" Or tipo = "Test" Or tipo = "TP" Or tipo = "Base" Or tipo = "PTU" Or tipo = "Universitario" Then
            dt.Columns.Add("Pregunta", GetType(Integer))
            dt.Columns.Add("IdPregunta", GetType(Long))
            dt.Columns.Add("Dificultad", GetType(Integer))
            dt.Columns.Add("DificultadM", GetType(Double))
            Return dt
        End If
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' tipo is inserted into two table names, so "Curr" reads DistribucionPruebaCurr joined to
        ' PruebaCurrDesdeBase, and only the test id goes through a parameter. Ordering by
        ' D.Pregunta returns rows in question order.
        cmd.CommandText = "SELECT D.Pregunta, P.IdPregunta, P.Dificultad, P.DificultadM FROM DistribucionPrueba" + tipo + " D INNER JOIN PreguntasBase P ON D.IdPregunta = P.IdPregunta INNER JOIN Prueba" + tipo + "DesdeBase Pr ON D.IdPruebaBase = Pr.IdPruebaBase WHERE Pr.IdPrueba = @prueba ORDER BY D.Pregunta"
        ' Clearing is needed because cmd is shared and still holds the parameters of whatever
        ' query ran before.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            ' On failure the table is returned as it stands after the failed fill, so callers get
            ' no exception and must cope with missing rows.
            MsgBox("Se produjo un error al cargar la distribución de preguntas provenientes desde la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return dt
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the IdGrupo linked to a question in PreguntaEnGrupo, taking the first column of the
    ''' first row if several rows match.
    ''' </summary>
    Public Shared Function getGrupo(ByVal rutacn As String, ByVal idpreg As Long) As Long
        Dim grupo As Long = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdGrupo FROM PreguntaEnGrupo WHERE IdPregunta = @preg"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@preg", idpreg)
        Try
            cn.Open()
            ' When no row matches, ExecuteScalar gives Nothing, which converts to 0 for a Long; a
            ' failing query or conversion lands in the Catch, and grupo stays 0.
            grupo = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al determinar el grupo asociado a la pregunta seleccionada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' The error path closes cn just as the success path does, since later methods call
            ' cn.Open again.
            cn.Close()
        End Try
        Return grupo
    End Function
    ''' <summary>
    ''' Builds, for one question of one form, the letters of its alternatives: F.A through F.E each
    ''' hold a number from 1 to 5 that becomes "a" to "e". For example, stored values 3,1,2,5,4 give
    ''' {"c","a","b","e","d"}.
    ''' </summary>
    Public Shared Function getOrdenAlt(ByVal rutacn As String, ByVal prueba As Long, ByVal tipo As String, ByVal preg As Integer, ByVal forma As Integer) As String()
        ' alts(4) gives five slots, indexes 0 to 4, one per column A to E; any slot not set stays
        ' Nothing.
        Dim alts(4) As String
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' tipo again picks the table family; the three filters should narrow the result to one
        ' row, and only the first row is read below.
        cmd.CommandText = "SELECT F.A, F.B, F.C, F.D, F.E FROM FormasPrueba" + tipo + " F INNER JOIN Prueba" + tipo + "DesdeBase P ON F.IdPruebaBase = P.IdPruebaBase WHERE P.IdPrueba = @prueba AND F.Forma = @forma AND F.Pregunta = @preg"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", prueba)
        cmd.Parameters.AddWithValue("@forma", forma)
        cmd.Parameters.AddWithValue("@preg", preg)
        da.SelectCommand = cmd
        Dim dt As New DataTable
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener el orden de las alternativas en la forma seleccionada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return alts
        End Try
        ' If the query found no row, dt(0) throws on every pass and the empty Catch swallows it,
        ' so all five slots stay Nothing; a null or a value outside 1 to 5 likewise leaves its
        ' slot Nothing.
        For i = 0 To 4
            Try
                Select Case CInt(dt(0)(i))
                    Case 1
                        alts(i) = "a"
                    Case 2
                        alts(i) = "b"
                    Case 3
                        alts(i) = "c"
                    Case 4
                        alts(i) = "d"
                    Case 5
                        alts(i) = "e"
                End Select
            Catch ex As Exception

            End Try
        Next
        Return alts
    End Function
    ''' <summary>
    ''' Lists every question in PreguntasBase with the grade and subject taken from RelAsigGrad
    ''' through IdRel; the inner join drops any question whose IdRel has no match.
    ''' </summary>
    Public Shared Function loadPreg(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.IdPregunta, P.Nombre, G.IdGrado, G.IdAsignatura, P.IdEje, P.IdSubeje, P.IdHabilidad FROM PreguntasBase P INNER JOIN RelAsigGrad G ON P.IdRel = G.IdRel"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ErrorToString)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the distinct axes (Eje name and IdEje) linked to one subject-grade relation through
    ''' EjesEnRel, sorted by name; on error a message is shown and the table is returned as filled
    ''' so far.
    ''' </summary>
    Public Shared Function loadEjesAux(ByVal rutacn As String, ByVal rel As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Nombre AS Eje, E.IdEje FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel WHERE R.IdRel = @rel ORDER BY Eje ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rel", rel)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return dt
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Same shape as loadEjesAux, but for Habilidades through HabsEnRel, returning the columns
    ''' Habilidad and IdHabilidad sorted by name.
    ''' </summary>
    Public Shared Function loadHabsAux(ByVal rutacn As String, ByVal rel As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Nombre AS Habilidad, E.IdHabilidad FROM Habilidades E INNER JOIN HabsEnRel ER ON E.IdHabilidad = ER.IdHabilidad INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel WHERE R.IdRel = @rel ORDER BY Habilidad ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rel", rel)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return dt
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Recomputes DificultadM for each question of the test from answers stored in four result
    ''' families: Curr, Diag, SIMCE and PSU. Per question it runs four correct-answer counts, four
    ''' answered counts and one UPDATE, opening and closing cn around each statement.
    ''' </summary>
    Public Shared Sub updateDifPreg(ByVal rutacn As String, ByVal prueba As Estructuras.Prueba, ByRef prog As ProgressBar, Optional ByRef progreso As Integer = 0, Optional ByRef bw As BackgroundWorker = Nothing)
        Dim dt As DataTable = prueba.preguntasBase(rutacn)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        For Each fila As DataRow In dt.Rows
            cmd.Parameters.Clear()
            ' The second column of each row is bound as @preg and stays bound for all nine
            ' statements of this question; the list is cleared only at the start of the next pass.
            cmd.Parameters.AddWithValue("@preg", fila(1))
            Dim num As Integer = 0
            ' A response counts as correct when the character of R.Respuesta at position
            ' D.Pregunta is a letter whose column, in the key row for the same test, question and
            ' form, holds '1'. A question can therefore have more than one accepted letter.
            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosCurr R INNER JOIN PruebaCurrDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaCurr D ON P.IdPruebaBase = D.IdPruebaBase INNER JOIN RespuestasCurr Re ON R.IdPrueba = Re.IdPrueba AND D.Pregunta = Re.Pregunta AND Re.Forma = R.Forma WHERE (D.IdPregunta = @preg) AND (((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'a') AND (Re.A = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'b') AND (Re.B = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'c') AND (Re.C = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'd') AND (Re.D = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'e') AND (Re.E = '1')))"
            Try
                cn.Open()
                num += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' Any failed statement ends the whole run. Questions already handled keep their
                ' new DificultadM, and progreso reflects how many finished.
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosDiag R INNER JOIN PruebaDiagDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaDiag D ON P.IdPruebaBase = D.IdPruebaBase INNER JOIN RespuestasDiag Re ON R.IdPrueba = Re.IdPrueba AND D.Pregunta = Re.Pregunta AND Re.Forma = R.Forma WHERE (D.IdPregunta = @preg) AND (((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'a') AND (Re.A = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'b') AND (Re.B = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'c') AND (Re.C = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'd') AND (Re.D = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'e') AND (Re.E = '1')))"
            Try
                cn.Open()
                num += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosSIMCE R INNER JOIN PruebaSIMCEDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaSIMCE D ON P.IdPruebaBase = D.IdPruebaBase INNER JOIN RespuestasSIMCE Re ON R.IdPrueba = Re.IdPrueba AND D.Pregunta = Re.Pregunta AND Re.Forma = R.Forma WHERE (D.IdPregunta = @preg) AND (((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'a') AND (Re.A = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'b') AND (Re.B = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'c') AND (Re.C = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'd') AND (Re.D = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'e') AND (Re.E = '1')))"
            Try
                cn.Open()
                num += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosPSU R INNER JOIN PruebaPSUDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaPSU D ON P.IdPruebaBase = D.IdPruebaBase INNER JOIN RespuestasPSU Re ON R.IdPrueba = Re.IdPrueba AND D.Pregunta = Re.Pregunta AND Re.Forma = R.Forma WHERE (D.IdPregunta = @preg) AND (((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'a') AND (Re.A = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'b') AND (Re.B = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'c') AND (Re.C = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'd') AND (Re.D = '1')) OR ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'e') AND (Re.E = '1')))"
            Try
                cn.Open()
                num += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            Dim den As Integer = 0
            ' The denominator counts every response to the question in this family except those
            ' whose character is 'o' or 'm'; it needs no join to the answer key.
            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosCurr R INNER JOIN PruebaCurrDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaCurr D ON P.IdPruebaBase = D.IdPruebaBase WHERE (D.IdPregunta = @preg) AND NOT ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'o') OR (SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'm'))"
            Try
                cn.Open()
                den += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosDiag R INNER JOIN PruebaDiagDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaDiag D ON P.IdPruebaBase = D.IdPruebaBase WHERE (D.IdPregunta = @preg) AND NOT ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'o') OR (SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'm'))"
            Try
                cn.Open()
                den += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosSIMCE R INNER JOIN PruebaSIMCEDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaSIMCE D ON P.IdPruebaBase = D.IdPruebaBase WHERE (D.IdPregunta = @preg) AND NOT ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'o') OR (SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'm'))"
            Try
                cn.Open()
                den += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM ResultadosPSU R INNER JOIN PruebaPSUDesdeBase P ON R.IdPrueba = P.IdPrueba INNER JOIN DistribucionPruebaPSU D ON P.IdPruebaBase = D.IdPruebaBase WHERE (D.IdPregunta = @preg) AND NOT ((SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'o') OR (SUBSTRING(R.Respuesta, D.Pregunta, 1) = 'm'))"
            Try
                cn.Open()
                den += CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al calcular la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            Dim dif As Decimal = 0
            If den > 0 Then
                ' In VB, num / den is floating-point division, so nothing is truncated. For
                ' example, num 30 and den 40 give 1 + 4 × 0.75 = 4.00, and num 1 and den 3 give 1
                ' + 1.3333 = 2.33. While num ≤ den the result stays between 1 and 5; when den is
                ' 0, dif stays 0.
                dif = Decimal.Round(CDec(1 + 4 * (num / den)), 2, MidpointRounding.AwayFromZero)
            End If
            cmd.CommandText = "UPDATE PreguntasBase SET DificultadM = @dif WHERE IdPregunta = @preg"
            ' @dif is appended after @preg, which is still bound from the top of the loop, so the
            ' UPDATE sees both parameters.
            cmd.Parameters.AddWithValue("@dif", dif)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar la dificultad acumulada de las preguntas presentes en la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
            ' progreso is ByRef, so the caller sees one added for each question written.
            progreso += 1
        Next
    End Sub
    ''' <summary>
    ''' Collects the distinct courses whose students have results in any test listed in pruebas,
    ''' reading each row's Id column. The query text is chosen once and rerun per test, and each
    ''' fill appends to dt.
    ''' </summary>
    Public Shared Function getCursos(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String, ByVal asig As Long) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' For PSU, PTU and SIMCE the joins also pass through DistEnsayos and RelAsigGrad, so a
        ' result counts only when the student's course relation matches the IdEnsayo of that test
        ' and the course's grade.
        If tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE" Then
            ' With niv1 empty, courses are not split by level: Curso is the bare name and IdNivel
            ' a constant 0. Otherwise Curso is the name followed by the niv1, niv2 or niv3 label
            ' chosen by RA.IdNivel 1, 2 or 3, so name "4°" with niv1 "A" gives "4°A". Any other
            ' level makes MySQL's CONCAT return NULL.
            If niv1.Length = 0 Then
                cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM Resultados" + tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN DistEnsayos" + tipo + " D ON D.IdRel = RA.IdRel INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado INNER JOIN Pruebas" + tipo + " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE P.IdPrueba = @id"
            Else
                cmd.CommandText = "SELECT DISTINCT CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre FROM Resultados" + tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN DistEnsayos" + tipo + " D ON RA.IdRel = D.IdRel INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado INNER JOIN Pruebas" + tipo + " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE P.IdPrueba = @id"
            End If
        Else
            If niv1.Length = 0 Then
                cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM Resultados" + tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN Pruebas" + tipo + " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
            Else
                cmd.CommandText = "SELECT DISTINCT CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre FROM Resultados" + tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN Pruebas" + tipo + " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
            End If
        End If

        For Each prueba As DataRow In pruebas.Rows
            cmd.Parameters.Clear()
            ' Parameters are rebuilt on every pass although only @id changes, and the level labels
            ' are bound even for queries that do not use them.
            cmd.Parameters.AddWithValue("@id", prueba("Id"))
            cmd.Parameters.AddWithValue("@niv1", niv1)
            cmd.Parameters.AddWithValue("@niv2", niv2)
            cmd.Parameters.AddWithValue("@niv3", niv3)
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al obtener los cursos evaluados en esta prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' A failure stops the loop and returns the rows gathered from earlier tests,
                ' unsorted and possibly with duplicates.
                Return dt
            End Try
        Next

        ' When no fill ran, as with an empty pruebas table, dt has no columns. Adding the five as
        ' untyped columns lets the sort and ToTable below work.
        If dt.Columns.Count = 0 Then
            For Each c As String In {"Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre"}
                dt.Columns.Add(c)
            Next
        End If
        dt.DefaultView.Sort = "IdGrado ASC, Nombre ASC, IdNivel ASC"
        ' SQL DISTINCT removes duplicates only within one test, so ToTable with distinct set
        ' merges a course that appears in several tests into one row. The rows keep the order set
        ' by the sort above: grade, then name, then level.
        dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre")
        Return dt
    End Function
End Class
