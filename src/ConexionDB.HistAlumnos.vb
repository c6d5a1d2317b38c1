' Builds per-course student lists and fills student-by-test tables with scores, for a historical
' view across several tests. getAlumnos and getAlumnosAlcalde run one query per row of the pruebas
' table and merge the results into one sorted, distinct student table. histAlumnos and
' histAlumnosDet then fill such a table in place, treating every column from the third on as a
' test id and writing each student's score or percentage of correct answers there. Every method
' reuses the class-level cmd together with cn and da, resetting connection string, timeout, text
' and parameters, so one call must finish before the next starts. loadAlumnos builds a roster
' whose Niv column is rescaled from seeded random values.
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types

Partial Public Class ConexionDB
    ''' <summary>
    ''' Returns the distinct Nombre and IdAlumno pairs of students in course curso who have a result
    ''' in any test listed in the Id column of pruebas. tipo is concatenated into the table names,
    ''' so it picks the Resultados, Pruebas and DistEnsayos tables that are queried.
    ''' </summary>
    Public Shared Function getAlumnos(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String,
                                  ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String,
                                  ByVal asig As Long, ByVal curso As Long, ByVal nivel As Integer) As DataTable
        Dim al As DataTable = New DataTable()
        ' The shared command is reconfigured on every call because the other methods leave their
        ' own connection string, text and parameters on it.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        ' For these three types, the DistEnsayos and RelAsigGrad joins count a student only if
        ' their course relation is assigned the IdEnsayo that the test belongs to and the
        ' assignment's grade equals the course's grade.
        If tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE" Then

            ' An empty niv1 means no level filter. Any other niv1 adds RA.IdNivel = @nivel, and
            ' the value compared there is the nivel argument, not niv1.
            If niv1.Length() = 0 Then
                cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN DistEnsayos" & tipo & " D ON D.IdRel = RA.IdRel " _
                & "INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo " _
                & "WHERE P.IdPrueba = @id AND C.IdCurso = @curso"
            Else
                cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN DistEnsayos" & tipo & " D ON RA.IdRel = D.IdRel " _
                & "INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo " _
                & "WHERE P.IdPrueba = @id AND C.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        Else
            ' Other types join Pruebas to the results directly, with no assignment or grade check.
            If niv1.Length() = 0 Then
                cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba " _
                & "WHERE P.IdPrueba = @id AND C.IdCurso = @curso"
            Else
                cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba " _
                & "WHERE P.IdPrueba = @id AND C.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        End If

        ' One query runs per test row, and Fill appends to al. For example, if student 5 took
        ' tests 10 and 11, al gets two identical rows, which are merged after the loop. @nivel is
        ' added every time, and query texts without RA.IdNivel simply do not use it.
        For Each row As DataRow In pruebas.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", row("Id"))
            cmd.Parameters.AddWithValue("@curso", curso)
            cmd.Parameters.AddWithValue("@nivel", nivel)
            da.SelectCommand = cmd
            Try
                da.Fill(al)
            Catch ex As Exception
                ' On a failed query, the remaining tests are skipped and the rows gathered so far
                ' are returned unsorted and not yet de-duplicated.
                MsgBox("Se produjo un error al los cursos evaluados en esta prueba. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return al
            End Try
        Next
        al.DefaultView.Sort = "Nombre ASC"
        ' ToTable(True, ...) copies the sorted view into a new table of distinct rows with only
        ' these two columns, so al is replaced rather than reordered.
        al = al.DefaultView.ToTable(True, {"Nombre", "IdAlumno"})

        Return al
    End Function
    ''' <summary>
    ''' Works like getAlumnos, but the ids in pruebas are matched against P.Institucional instead of
    ''' P.IdPrueba, and every row carries a Cliente column. That column holds cliente, written into
    ''' the query text as a quoted literal.
    ''' </summary>
    Public Shared Function getAlumnosAlcalde(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String,
                                  ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String,
                                  ByVal asig As Long, ByVal curso As Long, ByVal nivel As Integer, ByVal cliente As Long) As DataTable
        Dim al As DataTable = New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE" Then
            If niv1.Length() = 0 Then
                cmd.CommandText = "SELECT DISTINCT '" & cliente & "' as 'Cliente', A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN DistEnsayos" & tipo & " D ON D.IdRel = RA.IdRel " _
                & "INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo " _
                & "WHERE P.Institucional = @id AND C.IdCurso = @curso"
            Else
                cmd.CommandText = "SELECT DISTINCT '" & cliente & "' as 'Cliente', A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN DistEnsayos" & tipo & " D ON RA.IdRel = D.IdRel " _
                & "INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo " _
                & "WHERE P.Institucional = @id AND C.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        Else
            ' Unlike getAlumnos, the non-PSU/PTU/SIMCE branch here also requires P.IdRel =
            ' RA.IdRel, which ties the test to the student's course relation.
            If niv1.Length() = 0 Then
                cmd.CommandText = "SELECT DISTINCT '" & cliente & "' as 'Cliente', A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel " _
                & "WHERE P.Institucional = @id AND C.IdCurso = @curso"
            Else
                cmd.CommandText = "SELECT DISTINCT '" & cliente & "' as 'Cliente', A.Nombre, A.IdAlumno " _
                & "FROM Resultados" & tipo & " R " _
                & "INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno " _
                & "INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno " _
                & "INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso " _
                & "INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel " _
                & "WHERE P.Institucional = @id AND C.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        End If

        For Each row As DataRow In pruebas.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", row("Id"))
            cmd.Parameters.AddWithValue("@curso", curso)
            cmd.Parameters.AddWithValue("@nivel", nivel)
            da.SelectCommand = cmd
            Try
                da.Fill(al)
            Catch ex As Exception
                MsgBox("Se produjo un error al los cursos evaluados en esta prueba. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return al
            End Try
        Next
        al.DefaultView.Sort = "Nombre ASC"
        ' Cliente is part of the distinct key, but it is the same literal on every row of one
        ' call, so rows still merge exactly as they would by Nombre and IdAlumno alone.
        al = al.DefaultView.ToTable(True, {"Nombre", "IdAlumno", "Cliente"})

        Return al
    End Function
    ''' <summary>
    ''' Fills general in place. It loads every result of the chosen table family once, without
    ''' filters, then looks up each cell in memory by IdAlumno and by the test id taken from the
    ''' column name. Columns 0 and 1 are skipped, matching the Nombre and IdAlumno pair that
    ''' getAlumnos returns first.
    ''' </summary>
    Public Shared Sub histAlumnos(ByVal rutacn As String, ByVal tipo As String, ByRef general As DataTable,
                                  Optional ByVal alcalde As Boolean = False)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Each type stores its score in a different column (PS, P or Nota). The alias Res lets the
        ' lookup below read all of them by one name.
        Select Case tipo
            Case "PSU"
                cmd.CommandText = "SELECT R.IdPrueba, R.IdAlumno, R.PS AS Res FROM ResultadosPSU R"
            Case "PTU"
                cmd.CommandText = "SELECT R.IdPrueba, R.IdAlumno, R.PS AS Res FROM ResultadosPTU R"
            Case "SIMCE"
                cmd.CommandText = "SELECT R.IdPrueba, R.IdAlumno, R.P AS Res FROM ResultadosSIMCE R"
            Case Else
                cmd.CommandText = "SELECT R.IdPrueba, R.IdAlumno, R.Nota AS Res FROM Resultados" & tipo & " R"
        End Select
        da.SelectCommand = cmd
        Dim alumnos As DataTable = New DataTable()
        Try
            da.Fill(alumnos)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los resultados de los alumnos en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        For Each row As DataRow In general.Rows
            For i = 2 To general.Columns.Count - 1
                ' Any failure in one cell, such as no matching result or a non-numeric Res, is
                ' swallowed and leaves only that cell unchanged.
                Try
                    If general.Columns(i).ColumnName <> "Cliente" Then
                        Dim idp As String = general.Columns(i).ColumnName
                        ' In alcalde mode the column names are institutional ids, so each one is
                        ' passed through IdPruebasDesdeInstitucional before it is used as IdPrueba
                        ' in the filter.
                        If alcalde Then idp = IdPruebasDesdeInstitucional(CLng(idp), tipo, rutacn)
                        ' PSU, PTU and SIMCE scores are rounded to whole numbers and other grades
                        ' to one decimal, both away from zero: 612.5 becomes 613 and 5.45 becomes
                        ' 5.5. Only the first matching result row is used. If no row matches,
                        ' indexing (0) throws and the catch below skips the cell.
                        If tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE" Then
                            row(general.Columns(i).ColumnName) = Math.Round(CDec(alumnos.Select("IdAlumno = " & row("IdAlumno").ToString & " AND IdPrueba = " & idp)(0)("Res")), 0, MidpointRounding.AwayFromZero)
                        Else
                            row(general.Columns(i).ColumnName) = Math.Round(CDec(alumnos.Select("IdAlumno = " & row("IdAlumno").ToString & " AND IdPrueba = " & idp)(0)("Res")), 1, MidpointRounding.AwayFromZero)
                        End If

                        ' A result of exactly zero is shown as empty (DBNull) instead of 0.
                        If CDec(row(general.Columns(i).ColumnName)) = 0 Then
                            row(general.Columns(i).ColumnName) = DBNull.Value
                        End If
                    End If
                Catch ex As Exception

                End Try


            Next
        Next
    End Sub
    ''' <summary>
    ''' Fills detalle in place with each student's percentage of correct answers for one set of
    ''' detail rows within course curso. When tipoesh is below 4, rows are selected by Tipo =
    ''' tipoesh and a single Id. From 4 up, Tipo is fixed to 1 and any Id listed in idesh matches.
    ''' </summary>
    Public Shared Sub histAlumnosDet(ByVal rutacn As String, ByVal tipo As String, ByRef detalle As DataTable,
                                     ByVal tipoesh As Integer, ByVal idesh As String, ByVal curso As Long, ByVal nivel As Integer, Optional ByVal alcalde As Boolean = False)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim al As String = ""
        If tipoesh < 4 Then
            ' Here nivel = 0 means no level filter, while getAlumnos decides this from whether
            ' niv1 is empty.
            If nivel = 0 Then
                al = "SELECT D.IdPrueba, D.IdAlumno, D.B AS Buenas, D.T AS Total " _
                & "FROM DetalleAlumno" & tipo & " D " _
                & "INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno " _
                & "WHERE D.Tipo = @tipo AND D.Id = @id AND RA.IdCurso = @curso"
            Else
                al = "SELECT D.IdPrueba, D.IdAlumno, D.B AS Buenas, D.T AS Total " _
                & "FROM DetalleAlumno" & tipo & " D " _
                & "INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno " _
                & "WHERE D.Tipo = @tipo AND D.Id = @id AND RA.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        Else
            If nivel = 0 Then
                al = "SELECT D.IdPrueba, D.IdAlumno, D.B AS Buenas, D.T AS Total " _
                & "FROM DetalleAlumno" & tipo & " D " _
                & "INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno " _
                & "WHERE D.Tipo = 1 AND D.Id in (" & MarcadoresLista("id", idesh) & ") AND RA.IdCurso = @curso"
            Else
                al = "SELECT D.IdPrueba, D.IdAlumno, D.B AS Buenas, D.T AS Total " _
                & "FROM DetalleAlumno" & tipo & " D " _
                & "INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno " _
                & "WHERE D.Tipo = 1 AND D.Id in (" & MarcadoresLista("id", idesh) & ") AND RA.IdCurso = @curso AND RA.IdNivel = @nivel"
            End If
        End If

        cmd.CommandText = al
        ' Parameters are cleared because the shared command still holds those of the previous
        ' call.
        cmd.Parameters.Clear()
        If tipoesh < 4 Then
            cmd.Parameters.AddWithValue("@tipo", tipoesh)
        End If
        ' @id carries the single id below 4; from 4 up each listed id gets its own placeholder.
        cmd.Parameters.AddWithValue("@id", idesh)
        ' The list parameters are added only when the query text contains the IN list, that is,
        ' from tipoesh 4 up.
        If tipoesh >= 4 Then AgregarLista(cmd, "id", idesh)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@nivel", nivel)
        da.SelectCommand = cmd

        Dim alumnos As DataTable = New DataTable()
        Try
            da.Fill(alumnos)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener el detalle de los cursos en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        For Each row As DataRow In detalle.Rows
            For i = 2 To detalle.Columns.Count - 1
                Try
                    If detalle.Columns(i).ColumnName <> "Cliente" Then
                        Dim idp As String = detalle.Columns(i).ColumnName
                        If alcalde Then idp = IdPruebasDesdeInstitucional(CLng(idp), tipo, rutacn)
                        ' Compute pools all matching rows before dividing, so it does not average
                        ' per-row percentages. For example, rows with Buenas 3 and 4 and Total 5
                        ' and 5 give 100 * 7 / 10 = 70.0. When no row matches, Compute returns
                        ' DBNull, CDec throws and the cell is left as it was.
                        row(detalle.Columns(i).ColumnName) = Math.Round(CDec(alumnos.Compute("100 * SUM(Buenas) / SUM(Total)", "IdPrueba = " & idp & " AND IdAlumno = " & row("IdAlumno").ToString)), 1, MidpointRounding.AwayFromZero)
                    End If
                Catch ex As Exception

                End Try
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns a roster with a Forma of 0, an empty Respuesta of up to 180 characters and a Niv
    ''' value for each student. For PSU, SIMCE and PTU, it lists at most 40 students alphabetically
    ''' from course relations assigned to trial rel. For other types, it lists the students of
    ''' relation rel. RAND(A.IdAlumno) is seeded by the student's id, so a student gets the same Niv
    ''' value on every call.
    ''' </summary>
    Public Shared Function loadAlumnos(ByVal rutacn As String,
                                    ByVal rel As Integer, ByVal tipo As String) As DataTable
        Dim al As DataTable = New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If tipo = "PSU" Or tipo = "SIMCE" Or tipo = "PTU" Then
            cmd.CommandText = "SELECT DISTINCT A.Rut, CAST('0' AS SIGNED) AS Forma, CAST('' AS CHAR(180)) AS Respuesta, RAND(A.IdAlumno) AS Niv, A.Nombre " _
            & "FROM Alumnos A " _
            & "INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno " _
            & "INNER JOIN DistEnsayos" & tipo & " D ON R.IdRel = D.IdRel " _
            & "INNER JOIN Ensayos" & tipo & " E ON D.IdEnsayo = E.IdEnsayo " _
            & "WHERE E.IdEnsayo = @rel " _
            & "ORDER BY A.Nombre LIMIT 40"
        Else
            cmd.CommandText = "SELECT DISTINCT A.Rut, CAST('0' AS SIGNED) AS Forma, CAST('' AS CHAR(180)) AS Respuesta, RAND(A.IdAlumno) AS Niv, A.Nombre " _
            & "FROM Alumnos A " _
            & "INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno " _
            & "WHERE R.IdRel = @rel " _
            & "ORDER BY A.Nombre"
        End If


        cmd.Parameters.Clear()
        ' For the Test and Libre types, the rel argument is ignored and fixed relation ids are
        ' used. Both types go through the second query, so these are RelAlumCur.IdRel values.
        If tipo = "Test" Then
            cmd.Parameters.AddWithValue("@rel", 2)
        ElseIf tipo = "Libre" Then
            cmd.Parameters.AddWithValue("@rel", 63)
        Else
            cmd.Parameters.AddWithValue("@rel", rel)
        End If

        da.SelectCommand = cmd
        Try
            da.Fill(al)
        Catch ex As Exception
            ' On failure, the empty table is returned after the message is shown.
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Return al
        End Try

        ' An empty result has no Niv to rescale, and MAX would return DBNull.
        If al.Rows.Count = 0 Then Return al
        ' Niv is min-max rescaled to the range 0 to 1. For example, 0.2, 0.5 and 0.8 become 0, 0.5
        ' and 1. Single.Epsilon then lifts the smallest value above zero while leaving larger
        ' values effectively unchanged.
        Dim vmax As Single = CSng(al.Compute("MAX(Niv)", ""))
        Dim vmin As Single = CSng(al.Compute("MIN(Niv)", ""))
        'normalizar para que sean todos los valores > 0
        al.Columns("Niv").ReadOnly = False
        For Each row As DataRow In al.Rows
            row("Niv") = (CSng(row("Niv")) - vmin) / (vmax - vmin) * 1 + Single.Epsilon
        Next
        Return al
    End Function
End Class
