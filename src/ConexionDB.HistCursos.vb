' Fetches per-course data for a historical results view from MySQL, with one query family per test
' type (PSU, PTU and SIMCE go through DistEnsayos tables, any other tipo joins Pruebas directly).
' getCursosAlcalde lists the courses, one distinct row per course and level, that have results in
' a set of institutional tests. histCursos and histCursosDet then take a table whose columns from
' index 5 on are named after test ids, and they fill each cell with a course's average score or
' its percentage of correct answers. Both fill methods match rows by IdCurso, and also by IdNivel
' when a level label is given. With alcalde set, they first translate institutional ids through
' IdPruebasDesdeInstitucional.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns one row per course (and per level when niv1 is non-empty) that has results in any
    ''' test of pruebas whose Institucional equals a row's Id. Each row is labelled "&lt;client
    ''' name&gt;-&gt;&lt;course name&gt;&lt;level label&gt;", and Cliente is set to cliente. An
    ''' empty pruebas returns an empty table without touching the database.
    ''' </summary>
    Public Shared Function getCursosAlcalde(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String, ByVal asig As Long, ByVal cliente As Long) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim dt As New DataTable
        Dim strF As String = ""
        ' Joins the Ids with OR, so Ids 12 and 15 give "P.Institucional=12 or P.Institucional=15".
        For Each d As DataRow In pruebas.Rows
            If strF = "" Then
                strF = "P.Institucional=" & d.Item("Id")
            Else
                strF = strF & " or P.Institucional=" & d.Item("Id")
            End If
        Next
        ' An empty strF means pruebas has no rows, and in that case the query below is skipped
        ' anyway.
        If strF = "" Then strF = "1=1"
        Dim nomcliente As String = ""
        If pruebas.Rows.Count > 0 Then
            nomcliente = NombreCliente(CStr(cliente))
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            ' PSU, PTU and SIMCE link courses to tests through DistEnsayos and RelAsigGrad, using
            ' the student's IdRel and the course's grade; other types match P.IdRel against the
            ' student's IdRel directly.
            If tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE" Then
                ' With no level labels, IdNivel is the constant 0, so each course collapses to one
                ' row.
                If niv1.Length = 0 Then
                    cmd.CommandText = "SELECT CONCAT( @nomcliente, '->',C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, @cliente as 'Cliente' FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN DistEnsayos" & tipo & " D ON D.IdRel = RA.IdRel INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE " & strF & " Group by C.IdCurso, C.IdGrado, IdNivel"
                Else
                    ' RA.IdNivel 1, 2 or 3 picks niv1, niv2 or niv3 as a suffix, so Nombre "3B"
                    ' with niv2 "X" and IdNivel 2 gives "3BX". Any other IdNivel leaves the CASE
                    ' NULL, and MySQL's CONCAT then makes Curso NULL.
                    cmd.CommandText = "SELECT CONCAT( @nomcliente, '->',CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END)) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre, @cliente as 'Cliente' FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN DistEnsayos" & tipo & " D ON RA.IdRel = D.IdRel INNER JOIN RelAsigGrad AG ON D.IdRel = AG.IdRel AND AG.IdGrado = C.IdGrado INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE " & strF & " Group by C.IdCurso, C.IdGrado, IdNivel"
                End If
            Else
                If niv1.Length = 0 Then
                    cmd.CommandText = "SELECT CONCAT( @nomcliente, '->',C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, @cliente as 'Cliente' FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel WHERE " & strF & " Group by C.IdCurso, C.IdGrado, IdNivel"
                Else
                    cmd.CommandText = "SELECT CONCAT( @nomcliente, '->',CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END)) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre, @cliente as 'Cliente' FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN Pruebas" & tipo & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel WHERE " & strF & " Group by C.IdCurso, C.IdGrado, IdNivel"
                End If
            End If
            ' Only these values go through parameters; tipo and the Id filter are placed into the
            ' SQL text.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nomcliente", nomcliente)
            cmd.Parameters.AddWithValue("@cliente", CStr(cliente))
            cmd.Parameters.AddWithValue("@niv1", niv1)
            cmd.Parameters.AddWithValue("@niv2", niv2)
            cmd.Parameters.AddWithValue("@niv3", niv3)
            ' This later value replaces the 999999 set above and is the timeout the Fill runs
            ' with.
            cmd.CommandTimeout = 500
            da.SelectCommand = cmd
            Try
                ' Fill opens and closes the connection itself, so no explicit Open is needed.
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al obtener los cursos evaluados en esta prueba. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                ' On failure the caller gets the empty table, not Nothing.
                Return dt
            End Try
            dt.DefaultView.Sort = ""
            ' ToTable with distinct set to True drops rows that repeat across the six listed
            ' columns.
            dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre", "Cliente")
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Fills the cells of general in place. For each row (a course, plus its level when niv is
    ''' non-empty) and each column from index 5 that is not Cliente, the column name is a test id,
    ''' and the cell receives that course's average score in that test.
    ''' </summary>
    Public Shared Function histCursos(ByVal rutacn As String, ByVal tipo As String, ByRef general As DataTable, ByVal niv As String, Optional alcalde As Boolean = False) As DataTable

        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim dt As New DataTable
        Dim strF As String = ""
        For Each d As DataRow In general.Rows
            ' Columns 0 to 4 describe the course; index 5 onwards are test columns, with Cliente
            ' skipped wherever it appears.
            For i = 5 To general.Columns.Count - 1
                If Not general.Columns(i).ColumnName = "Cliente" Then
                    Dim idprueba = general.Columns(i).ColumnName
                    ' In alcalde mode the column name is an institutional id and is translated to
                    ' this tipo's IdPrueba; only positive results enter the filter.
                    If alcalde Then idprueba = IdPruebasDesdeInstitucional(CLng(idprueba), tipo, rutacn)
                    If idprueba > 0 Then
                        If niv.Length = 0 Then
                            If strF = "" Then
                                ' Each course/test pair adds one clause, so IdCurso 7 with columns
                                ' 30 and 31 gives "(IdCurso = 7 AND P.IdPrueba = 30) or (IdCurso =
                                ' 7 AND P.IdPrueba = 31)". This limits the query to the averages
                                ' the table needs.
                                strF = "(IdCurso = " & d("IdCurso").ToString & " AND P.IdPrueba = " & idprueba & ")"
                            Else
                                strF = strF & " or (IdCurso = " & d("IdCurso").ToString & " AND P.IdPrueba = " & idprueba & ")"
                            End If
                        Else
                            If strF = "" Then
                                strF = "(IdCurso = " & d("IdCurso").ToString & " AND IdNivel = " & d("IdNivel").ToString & " AND P.IdPrueba = " & idprueba & ")"
                            Else
                                strF = strF & " or (IdCurso = " & d("IdCurso").ToString & " AND IdNivel = " & d("IdNivel").ToString & " AND P.IdPrueba = " & idprueba & ")"
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' With no usable pairs, every course/test combination is averaged.
        If strF = "" Then strF = "1=1"
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The averaged column depends on the type: PS for PSU and PTU, P for SIMCE, and Nota
        ' otherwise. Only the last branch skips DistEnsayos.
        If tipo = "PSU" Then
            If niv.Length = 0 Then
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, AVG(R.PS) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso"
            Else
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, RA.IdNivel, AVG(R.PS) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        ElseIf tipo = "PTU" Then
            If niv.Length = 0 Then
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, AVG(R.PS) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso"
            Else
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, RA.IdNivel, AVG(R.PS) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        ElseIf tipo = "SIMCE" Then
            If niv.Length = 0 Then
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, AVG(R.P) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso"
            Else
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, RA.IdNivel, AVG(R.P) AS Prom FROM DistEnsayos" & tipo & " D INNER JOIN Pruebas" & tipo & " P ON D.IdEnsayo = P.IdEnsayo INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno AND RA.IdRel = D.IdRel where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        Else
            If niv.Length = 0 Then
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, AVG(R.Nota) AS Prom FROM Pruebas" & tipo & " P INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso"
            Else
                cmd.CommandText = "SELECT P.IdPrueba, RA.IdCurso, RA.IdNivel, AVG(R.Nota) AS Prom FROM Pruebas" & tipo & " P INNER JOIN Resultados" & tipo & " R ON P.IdPrueba = R.IdPrueba INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno where " & strF & " GROUP BY P.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        End If
        cmd.CommandTimeout = 500
        da.SelectCommand = cmd
        Dim dw As New DataTable
        Try
            da.Fill(dw)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los promedios de los cursos evaluados en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Returns before any cell of general is changed.
            Return dt
        End Try
        Dim str As String = ""
        For Each d As DataRow In general.Rows
            For i = 5 To general.Columns.Count - 1
                If Not general.Columns(i).ColumnName = "Cliente" Then
                    ' Each row/column pair calls IdPruebasDesdeInstitucional again, so in alcalde
                    ' mode the translation runs once per row for every test column.
                    Dim idprueba = general.Columns(i).ColumnName
                    If alcalde Then idprueba = IdPruebasDesdeInstitucional(CLng(idprueba), tipo, rutacn)
                    If niv.Length = 0 Then
                        str = "IdCurso = " & d("IdCurso").ToString & " AND IdPrueba = " & idprueba
                    Else
                        str = "IdCurso = " & d("IdCurso").ToString & " AND IdNivel = " & d("IdNivel").ToString & " AND IdPrueba = " & idprueba
                    End If
                    ' Filters the fetched averages in memory; the expression uses the unprefixed
                    ' IdPrueba column of the result set.
                    Dim drw() As DataRow = dw.Select(str)
                    Try
                        ' Rounds to one decimal, half away from zero, so 5.45 becomes 5.5 and 5.44
                        ' becomes 5.4. When no average matches, drw(0) throws, the empty Catch
                        ' swallows it, and the cell keeps its previous value.
                        d(general.Columns(i).ColumnName) = Math.Round(CDec(drw(0).Item("Prom")), 1, MidpointRounding.AwayFromZero)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Fills detalle in place with the percentage of correct answers per course (and level) and
    ''' test, taken from DetalleAlumno rows selected by tipoesh and idesh.
    ''' </summary>
    Public Shared Sub histCursosDet(ByVal rutacn As String, ByVal tipo As String, ByRef detalle As DataTable, ByVal niv As String, ByVal tipoesh As Integer, ByVal idesh As String, Optional alcalde As Boolean = False)

        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim cmdstr As String = ""
        ' idesh is a comma-separated id list, and each entry gets its own placeholder, so "4, 9"
        ' gives @idesh0 and @idesh1 for an IN list.
        Dim valoresId() As String = idesh.Split(","c)
        Dim marcasId(valoresId.Length - 1) As String
        For k As Integer = 0 To valoresId.Length - 1
            marcasId(k) = "@idesh" & k
        Next
        ' tipoesh 4 matches detail rows of Tipo 1 whose Id is in the list; other values match
        ' D.Tipo = tipoesh and D.Id equal to the whole idesh string.
        If tipoesh = 4 Then
            If niv.Length = 0 Then
                cmdstr = "SELECT D.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, SUM(D.B) AS Buenas, SUM(D.T) AS Total FROM DetalleAlumno" & tipo & " D INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno WHERE D.Tipo = 1 AND D.Id in (" & String.Join(", ", marcasId) & ") GROUP BY D.IdPrueba, RA.IdCurso, IdNivel"
            Else
                cmdstr = "SELECT D.IdPrueba, RA.IdCurso, RA.IdNivel, SUM(D.B) AS Buenas, SUM(D.T) AS Total FROM DetalleAlumno" & tipo & " D INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno WHERE D.Tipo = 1 AND D.Id in (" & String.Join(", ", marcasId) & ") GROUP BY D.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        Else
            If niv.Length = 0 Then
                cmdstr = "SELECT D.IdPrueba, RA.IdCurso, CAST('0' AS SIGNED) AS IdNivel, SUM(D.B) AS Buenas, SUM(D.T) AS Total FROM DetalleAlumno" & tipo & " D INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno WHERE D.Tipo = @tipo AND D.Id = @id GROUP BY D.IdPrueba, RA.IdCurso, IdNivel"
            Else
                cmdstr = "SELECT D.IdPrueba, RA.IdCurso, RA.IdNivel, SUM(D.B) AS Buenas, SUM(D.T) AS Total FROM DetalleAlumno" & tipo & " D INNER JOIN RelAlumCur RA ON D.IdAlumno = RA.IdAlumno WHERE D.Tipo = @tipo AND D.Id = @id GROUP BY D.IdPrueba, RA.IdCurso, RA.IdNivel"
            End If
        End If
        cmd.CommandText = cmdstr
        cmd.Parameters.Clear()
        ' @tipo is bound only for values below 4; @id is always bound, even though the IN-list
        ' query does not reference it.
        If tipoesh < 4 Then cmd.Parameters.AddWithValue("@tipo", tipoesh)
        cmd.Parameters.AddWithValue("@id", idesh)
        If tipoesh = 4 Then
            For k As Integer = 0 To valoresId.Length - 1
                ' Entries are trimmed so spaces after commas do not become part of the value.
                cmd.Parameters.AddWithValue(marcasId(k), valoresId(k).Trim())
            Next
        End If
        da.SelectCommand = cmd
        Dim dt As New DataTable
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener el detalle de los cursos en las pruebas seleccionadas. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Leaves every cell of detalle as it was.
            Exit Sub
        End Try
        For Each d As DataRow In detalle.Rows
            ' Same layout rule as histCursos: test columns start at index 5, and Cliente is
            ' skipped.
            For i = 5 To detalle.Columns.Count - 1
                Try
                    If Not detalle.Columns(i).ColumnName = "Cliente" Then
                        Dim idprueba = detalle.Columns(i).ColumnName
                        Dim di As DataTable
                        Dim str As String = ""
                        If alcalde Then idprueba = IdPruebasDesdeInstitucional(CLng(idprueba), tipo, rutacn)
                        If niv.Length = 0 Then
                            str = "IdCurso = " & d("IdCurso").ToString & " AND IdPrueba = " & idprueba
                        Else
                            str = "IdCurso = " & d("IdCurso").ToString & " AND IdNivel = " & d("IdNivel").ToString & " AND IdPrueba = " & idprueba
                        End If
                        Try
                            ' CopyToDataTable throws on an empty selection, and the inner Catch
                            ' turns that into leaving the cell unchanged.
                            di = dt.Select(str).CopyToDataTable
                            ' Sums over the matching rows before dividing, so Buenas 7 and Total 9
                            ' give 100*7/9 = 77.77…, which rounds to 77.8.
                            d(detalle.Columns(i).ColumnName) = Math.Round(CDec(di.Compute("100 * SUM(Buenas) / SUM(Total)", "1=1")), 1, MidpointRounding.AwayFromZero)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub

End Class
