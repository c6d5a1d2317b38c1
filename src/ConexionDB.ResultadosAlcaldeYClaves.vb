Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns one row per distinct student, answer string, course and Rut for a single test,
    ''' ordered by student name. Only the type "Base" is supported. For any other type the method
    ''' returns an empty table before the database is touched. If the fill fails, a message box is
    ''' shown and the table is returned as it stands.
    ''' </summary>
    Public Shared Function getResultadosBasico(rutacn As String, prueba As Estructuras.Prueba) As DataTable
        Dim dt As New DataTable

        ' cn, cmd and da are class-level objects reused by every method here, so each method first
        ' resets the connection string, the connection and the command settings before building
        ' its own query.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' The type text becomes part of the table name, so the one literal accepted here reads
        ' from ResultadosBase.
        If prueba.Tipo = "Base" Then
            cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Respuesta, C.Nombre as Curso, A.Rut FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN Cursos as C on C.IdCurso=RA.IdCurso WHERE R.IdPrueba = @id ORDER BY A.Nombre ASC"
        Else
            Return dt
        End If

        ' The command object is reused, so parameters left by an earlier call must be cleared
        ' before this query's id is bound.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba.Id)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar el resumen de las correcciones realizadas. Error: " & ErrorToString(), 16, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns per-student result rows for one test, choosing among eight queries by test family
    ''' and by whether nivel is 0. Each query adds placeholder columns set to zero or empty, such as
    ''' Puntaje and 'Rend. (%)'. It also echoes cliente into every row and builds Curso1 from
    ''' ncliente, a separator and the course name. An unsupported or malformed type returns an empty
    ''' table without running any query.
    ''' </summary>
    Public Shared Function getResultadosAlcalde(rutacn As String, Tipo As String, IDPRUEBA As String, rel As Integer, nivel As Integer, cliente As Long, Optional ncliente As String = "") As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' cl is the separator placed between ncliente and the course name in Curso1. With ncliente
        ' "Colegio" and course "1A", Curso1 is "Colegio->1A". With no ncliente, both prefix parts
        ' are empty and Curso1 is just "1A".
        Dim cl As String = ""
        If ncliente.Length > 0 Then
            cl = "->"
        End If

        ' These seven types share one column layout and read from "Resultados" followed by the
        ' type, for example ResultadosCurr.
        If Tipo = "Curr" Or Tipo = "TP" Or Tipo = "Diag" Or Tipo = "Universitario" Or Tipo = "Libre" Or Tipo = "PME" Or Tipo = "Test" Then
            ' For "Test", B, M, O, PPon, PCer and PAb are returned as stored. The other types in
            ' this group strip trailing zeros and then a trailing dot, so 5.50 shows as 5.5 and
            ' 5.00 as 5.
            If Tipo = "Test" Then
                ' When nivel is 0, the Nivel column is the constant 0. Otherwise it is copied from
                ' RA.IdNivel. Only that column differs between the two Test queries.
                If nivel = 0 Then
                    ' The Rut expression inserts a hyphen before the last character, so a stored
                    ' 123456785 is shown as 12345678-5. Every query in this method builds Rut the
                    ' same way.
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, PCer, PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno,  " &
                                  " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                                  "CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel, @cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso and R.IdPrueba = @id ORDER BY A.Nombre ASC"
                Else
                    ' This query has no rel filter. Rows are limited only by the test id, as in
                    ' the nivel-0 case.
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, R.B, R.M, R.O, R.PPon, PCer, PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno,  " &
                                  " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                                  "CAST('' AS CHAR(100)) AS Logro, RA.IdNivel AS Nivel, @cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso and R.IdPrueba = @id ORDER BY A.Nombre ASC"
                End If
            Else
                If nivel = 0 Then
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, TRIM(TRAILING '.' FROM trim( trailing '0' from R.PPon)) as PPon, TRIM(TRAILING '.' FROM trim( trailing '0' from PCer)) as PCer, TRIM(TRAILING '.' FROM trim( trailing '0' from PAb)) as PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno,  " &
                                  " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                                  "CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel,@cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso and R.IdPrueba = @id ORDER BY A.Nombre ASC"
                Else
                    ' Unlike the Test queries, this one also keeps only enrolments whose RA.IdRel
                    ' equals rel.
                    cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, TRIM(TRAILING '.' FROM trim( trailing '0' from R.PPon)) as PPon, TRIM(TRAILING '.' FROM trim( trailing '0' from PCer)) as PCer, TRIM(TRAILING '.' FROM trim( trailing '0' from PAb)) as PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.Nota, RA.IdCurso, RA.IdNivel, A.IdAlumno,  " &
                                  " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                                  "CAST('' AS CHAR(100)) AS Logro, RA.IdNivel AS Nivel,@cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso and R.IdPrueba = @id AND RA.IdRel = @rel ORDER BY A.Nombre ASC"
                End If

            End If
        ElseIf Tipo = "SIMCE" Then
            ' SIMCE rows add R.P under the name SIMCE and place Nota after IdNivel, so column
            ' positions differ from the first group.
            If nivel = 0 Then
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, TRIM(TRAILING '.' FROM trim( trailing '0' from R.PPon)) as PPon, TRIM(TRAILING '.' FROM trim( trailing '0' from PCer)) as PCer, TRIM(TRAILING '.' FROM trim( trailing '0' from PAb)) as PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS SIMCE, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno,  " &
                              " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                              "CAST('' AS CHAR(100)) AS Logro, CAST('0' AS SIGNED) AS Nivel,@cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso AND R.IdPrueba = @id ORDER BY A.Nombre ASC"

            Else
                ' Here rel is compared with DistEnsayosSIMCE.IdEnsayo, not with RA.IdRel, so
                ' callers pass an assessment id in rel for this type.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, TRIM(TRAILING '.' FROM trim( trailing '0' from R.PPon)) as PPon, TRIM(TRAILING '.' FROM trim( trailing '0' from PCer)) as PCer, TRIM(TRAILING '.' FROM trim( trailing '0' from PAb)) as PAb, CAST('0' AS DECIMAL(6,3)) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS SIMCE, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno,  " &
                              " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                              "CAST('' AS CHAR(100)) AS Logro, RA.IdNivel As Nivel,@cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN DistEnsayosSIMCE D ON RA.IdRel = D.IdRel join Cursos WHERE Cursos.IdCurso=RA.IdCurso and  D.IdEnsayo = @rel AND R.IdPrueba = @id ORDER BY A.Nombre ASC"
            End If
        Else
            ' Any other type is pasted into two table names, ResultadosX and DistEnsayosX. Only
            ' letters, digits and underscores are accepted. For example, "Ensayo1" passes, while
            ' "a b" or "x;y" returns an empty table without querying.
            If Not System.Text.RegularExpressions.Regex.IsMatch(Tipo, "^[A-Za-z0-9_]+$") Then
                Return dt
            End If
            If nivel = 0 Then
                ' This family returns no PPon, PCer, PAb or Logro columns. It adds Percentil from
                ' R.P and PSU from R.PS, and its Puntaje placeholder is an integer rather than a
                ' decimal.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, CAST('0' AS SIGNED) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS Percentil, R.PS AS PSU, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno,  " &
                              " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                              "CAST('0' AS SIGNED) AS Nivel, @cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno join Cursos WHERE Cursos.IdCurso=RA.IdCurso AND R.IdPrueba = @id ORDER BY A.Nombre ASC"
            Else
                ' The distribution table name is built from the type in the same way as the
                ' results table, and rel is matched against D.IdEnsayo.
                cmd.CommandText = "SELECT DISTINCT A.Nombre, R.Forma, R.Respuesta, TRIM(TRAILING '.' FROM trim( trailing '0' from R.B)) as B, TRIM(TRAILING '.' FROM trim( trailing '0' from R.M)) as M, TRIM(TRAILING '.' FROM trim( trailing '0' from R.O)) as O, CAST('0' AS SIGNED) AS Puntaje, CAST('0' AS DECIMAL(4,2)) AS 'Rend. (%)', R.P AS Percentil, R.PS AS PSU, RA.IdCurso, RA.IdNivel, R.Nota, A.IdAlumno,  " &
                              " CONCAT(SUBSTRING(A.rut, 1, length(A.rut)-1), '-', SUBSTRING(A.rut, length(A.rut), length(A.rut))) as 'Rut', " &
                              "RA.IdNivel AS Nivel, @cliente as cliente, CONCAT (@ncliente, @cl,Cursos.Nombre) as 'Curso1' FROM Resultados" & Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN DistEnsayos" & Tipo & " D ON RA.IdRel = D.IdRel join Cursos WHERE Cursos.IdCurso=RA.IdCurso and D.IdEnsayo = @rel AND R.IdPrueba = @id ORDER BY A.Nombre ASC"
            End If
        End If


        ' All five parameters are bound on every call, including ones the chosen query does not
        ' reference, such as @rel when nivel is 0. Binding them all keeps the parameter setup
        ' identical for every branch.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDPRUEBA)
        cmd.Parameters.AddWithValue("@rel", rel)
        ' cliente is converted to text, so the cliente column arrives as a string rather than a
        ' number.
        cmd.Parameters.AddWithValue("@cliente", CStr(cliente))
        cmd.Parameters.AddWithValue("@ncliente", ncliente)
        cmd.Parameters.AddWithValue("@cl", cl)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
            ' Any read-only flags Fill set on the columns are cleared, so callers can write into
            ' placeholder columns such as Puntaje and 'Rend. (%)' of the returned table.
            For Each c As DataColumn In dt.Columns
                c.ReadOnly = False
            Next
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar el resumen de las correcciones realizadas para las institución Error: " & ErrorToString(), 16, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Reports whether a connection can be opened with the given string. It opens the connection
    ''' and closes it at once, and any exception during the open gives False. The shared connection
    ''' keeps rutacn as its connection string afterwards.
    ''' </summary>
    Public Shared Function tryConn(rutacn As String) As Boolean
        Dim b As Boolean

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cn.Open()
            b = True
            cn.Close()
        Catch ex As Exception
            b = False
        End Try

        Return b
    End Function

    ''' <summary>
    ''' For each grid row, writes the value in column 3 as the password of the professor whose id is
    ''' in column 2. It runs one UPDATE per row and opens and closes the connection each time. The
    ''' first failing row shows a message and ends the loop, and rows already written stay written
    ''' because no transaction wraps the loop.
    ''' </summary>
    Public Shared Sub updatePass(rutacn As String, dgv As DataGridView)
        Dim i As Integer

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Profesores SET Pass = @pass WHERE IdProfesor = @profesor"

        For i = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@pass", dgv.Item(3, i).Value)
            cmd.Parameters.AddWithValue("@profesor", dgv.Item(2, i).Value)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al editar el profesor en la base de datos. Error: " & ErrorToString(), 16, "Error")
                cn.Close()
                Exit For
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Sets one professor's password by IdProfesor. A success message appears only when the update
    ''' ran without an exception. An error shows a message and returns before the confirmation.
    ''' </summary>
    Public Shared Sub updatePass(rutacn As String, prof As Integer, pass As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Profesores SET Pass = @pass WHERE IdProfesor = @prof"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@pass", pass)
        cmd.Parameters.AddWithValue("@prof", prof)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cambiar la contraseña. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
            Exit Sub
        End Try
        MsgBox("Contraseña actualizada.", 64, "Éxito")
    End Sub

    ''' <summary>
    ''' Looks up the professor's Rut by id in the first database, then sets the password in the
    ''' second database on every Profesores row with that Rut. If either step fails, a message is
    ''' shown and the method leaves without the confirmation.
    ''' </summary>
    Public Shared Sub updatePass(rutacn As String, prof As Integer, pass As String, rutacn2 As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Rut FROM Profesores P WHERE IdProfesor = @prof"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prof", prof)
        Dim rut = ""
        Try
            cn.Open()
            ' If no professor has this id, ExecuteScalar returns Nothing and ToString throws.
            ' Control then goes to the handler, so the second database is never updated.
            rut = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cambiar la contraseña. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' The connection string can only be changed while the connection is closed. It was closed
        ' at the end of the previous Try block, so this order of steps must be kept.
        cn.ConnectionString = rutacn2
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Profesores SET Pass = @pass WHERE Rut = @prof"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@pass", pass)
        cmd.Parameters.AddWithValue("@prof", rut)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cambiar la contraseña. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
            Exit Sub
        End Try
        MsgBox("Contraseña actualizada.", 64, "Éxito")
    End Sub

    ''' <summary>
    ''' Uses the same row-by-row pattern as the grid version of updatePass, but writes column 3 of
    ''' each row to the Admin field. A failure stops at the first bad row, and earlier rows stay
    ''' updated.
    ''' </summary>
    Public Shared Sub updateAdmin(rutacn As String, dgv As DataGridView)
        Dim i As Integer

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Profesores SET Admin = @admin WHERE IdProfesor = @profesor"

        For i = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@admin", dgv.Item(3, i).Value)
            cmd.Parameters.AddWithValue("@profesor", dgv.Item(2, i).Value)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al editar el profesor en la base de datos. Error: " & ErrorToString(), 16, "Error")
                cn.Close()
                Exit For
            End Try
        Next


    End Sub

    ''' <summary>
    ''' Checks a password against the second database, using the Rut found for IdProfesor in the
    ''' first. It returns True only when at least one row there matches both Rut and password. A
    ''' failed lookup shows a message and returns False.
    ''' </summary>
    Public Shared Function checkPass(rutacn As String, pass As String, prof As Integer, rutacn2 As String) As Boolean
        Dim brl As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Rut FROM Profesores P WHERE IdProfesor = @prof"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prof", prof)
        Dim rut = ""
        Try
            cn.Open()
            rut = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar la contraseña actual. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
            Return brl
        End Try

        cn.ConnectionString = rutacn2
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT COUNT(*) FROM Profesores WHERE Rut = @prof AND Pass = @pass"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prof", rut)
        cmd.Parameters.AddWithValue("@pass", pass)
        Try
            cn.Open()
            ' COUNT(*) comes back as a 64-bit number that CInt narrows. Any count above zero means
            ' the pair matched.
            If CInt(cmd.ExecuteScalar) > 0 Then
                brl = True
            End If

            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar la contraseña actual. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
        End Try

        Return brl
    End Function

    ''' <summary>
    ''' Checks the password within one database by IdProfesor. It returns True when the count of
    ''' rows matching both values is above zero, and False on no match or on error.
    ''' </summary>
    Public Shared Function checkPass(rutacn As String, pass As String, prof As Integer) As Boolean
        Dim brl As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT COUNT(P.Rut) FROM Profesores P WHERE IdProfesor = @prof AND Pass = @pass"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prof", prof)
        cmd.Parameters.AddWithValue("@pass", pass)
        Dim n As Integer = 0
        Try
            cn.Open()
            n = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar la contraseña actual. Error: " & ErrorToString(), 16, "Error")
            cn.Close()
            Return brl
        End Try
        If n > 0 Then
            brl = True
        End If

        Return brl
    End Function

    ''' <summary>
    ''' Returns the name and id of each active course belonging to the given grade, sorted by name.
    ''' If the fill fails, the table comes back empty or partly filled after a message.
    ''' </summary>
    Public Shared Function loadCur(rutacn As String, grado As Integer) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT C.Nombre, C.IdCurso FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE G.IdGrado = @grado AND C.Activo = 1 ORDER BY C.Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@grado", grado)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString(), 16, "Error")
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' For each student enrolled in course cur under relation rel, returns the NivelAlumno row with
    ''' the latest Fecha on or before fecha. For example, with records at times t1 &lt; t2 and fecha
    ''' between them, the t1 record is returned. The subquery uses IN, so several records sharing
    ''' that latest date are all returned. Niv appears twice in the column list.
    ''' </summary>
    Public Shared Function loadClasNiv(rutacn As String, rel As Integer, cur As Integer, fecha As Date, Optional asdas As Integer = 0) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The second assignment wins, so this query times out after 999 seconds instead of the
        ' value set above.
        cmd.CommandTimeout = 999
        cmd.CommandText = "SELECT A.Rut, A.Nombre, N.Niv, N.Fecha, N.Prom, N.IdAlumno, N.Niv FROM RelAlumCur R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN NivelAlumno N ON A.IdAlumno = N.IdAlumno WHERE N.IdRel = R.IdRel AND N.IdRel = @rel AND R.IdCurso = @cur " &
            "AND N.Fecha IN (SELECT MAX(N2.Fecha) FROM RelAlumCur R2 INNER JOIN Alumnos A2 ON R2.IdAlumno = A2.IdAlumno INNER JOIN NivelAlumno N2 ON A2.IdAlumno = N2.IdAlumno WHERE N2.Fecha <= @fecha AND (N2.IdAlumno = N.IdAlumno) AND N2.IdRel = N.IdRel AND R2.IdCurso = R.IdCurso) ORDER BY A.Nombre"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rel", rel)
        cmd.Parameters.AddWithValue("@cur", cur)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        da.SelectCommand = cmd

        If Not IsDBNull(fecha) Then
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar la clasificación actual. Error: " & ErrorToString(), 16, "Error")
                Exit Try
            End Try
        End If

        Return dt
    End Function


End Class
