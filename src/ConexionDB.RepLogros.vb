' Builds per-student achievement report rows from MySQL results for one course and test, and
' checks whether an ensayo spans more than one subject. repLogros resolves the relation id for
' SIMCE tests and loads every student's answers into a local table. For each theme row in esh, it
' then scores each student with the Funciones helpers, adds the totals into esh, and writes
' per-student columns into data (themes 0 to 5) or data2 (themes 6 to 11). Both methods reuse the
' class's shared connection and command, clearing the command text and parameters before each
' query.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' The cut points corte1 to corte3 map a score to the labels nivel1 to nivel4, and nivs picks
    ''' whether a fourth level exists. A nonzero nivel also filters students by relation and level.
    ''' check scales the totals added to esh and decides whether rows in data and data2 are filled
    ''' in (check = 1) or removed.
    ''' </summary>
    Public Shared Sub repLogros(ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal nivel4 As String, ByVal nivs As Integer, ByVal rutacn As String, ByVal tiporep As String, ByVal prueba As Estructuras.Prueba, ByVal esh As DataTable, ByRef data As DataTable, ByRef data2 As DataTable, ByVal curso As Integer, ByVal check As Integer, Optional ByVal nivel As Integer = 0)
        Dim temp As New DataTable
        Dim pauta() As DataTable
        Dim corr() As DataTable
        Dim resps() As DataTable
        Dim func() As DataTable
        Dim dt As DataTable
        Dim fila, rel As Integer

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' For non-SIMCE tests prueba.Asig is used directly as the relation id. For SIMCE it is
        ' first treated as the ensayo id and swapped for the course's IdRel by the query below.
        rel = prueba.Asig
        If prueba.Tipo = "SIMCE" Then
            cmd.CommandText = "SELECT R.IdRel FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayos" & prueba.Tipo & " D ON R.IdRel = D.IdRel INNER JOIN Ensayos" & prueba.Tipo & " E ON D.IdEnsayo = E.IdEnsayo WHERE C.IdCurso = @curso AND E.IdEnsayo = @ensayo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", rel)
            cmd.Parameters.AddWithValue("@curso", curso)
            Try
                cn.Open()
                rel = cmd.ExecuteScalar()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString(), vbCritical, "Error")
                cn.Close()
                ' A failed lookup aborts the whole report, so data, data2 and esh are left
                ' untouched.
                Exit Sub
            End Try
        End If
        ' nivel = 0 means no filter on relation or level, so only the test and course restrict the
        ' students.
        If nivel = 0 Then
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre, R.Nota FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre, R.Nota FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdRel = @rel AND RA.IdNivel = @niv AND RA.IdCurso = @curso ORDER BY A.Nombre"
        End If

        ' All four parameters are bound whichever query was chosen.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", prueba.Id)
        cmd.Parameters.AddWithValue("@rel", rel)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@niv", nivel)
        da.SelectCommand = cmd
        Try
            ' The columns of temp are, by index: 0 answer string, 1 form, 2 student id, 3 name, 4
            ' grade. The code below reads them by these positions, and the rows come sorted by
            ' name.
            da.Fill(temp)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString(), vbCritical, "Error")
            Exit Sub
        End Try

        ' corr and func hold the full answer key and are used for the overall score. pauta and
        ' resps below are reloaded for each theme row.
        corr = prueba.loadPauta(rutacn)
        func = Funciones.Correctas(corr)

        fila = 0
        For Each row As DataRow In esh.Rows
            pauta = prueba.loadPauta(rutacn, row(0), tiporep)
            resps = Funciones.Correctas(pauta)
            For Each bw As DataRow In temp.Rows
                ' The first row of dt holds four counts for this student on the current theme,
                ' which are read as columns 0 to 3.
                dt = Funciones.DistResp(resps, bw(1), bw(0).ToString, pauta, prueba.PtjeAbtasTodas(rutacn, CLng(bw(2))), prueba.loadInfoAbtas(rutacn, False))
                ' The counts go into esh columns 3, 5, 7 and 9. They are multiplied by check, so 1
                ' adds them, 0 leaves the totals unchanged and a negative value subtracts them.
                row(3) = CInt(row(3)) + check * CInt(dt(0)(0))
                row(5) = CInt(row(5)) + check * CInt(dt(0)(1))
                row(7) = CInt(row(7)) + check * CInt(dt(0)(2))
                row(9) = CInt(row(9)) + check * CInt(dt(0)(3))
                If esh.Rows.IndexOf(row) <= 5 Then
                    If esh.Rows.IndexOf(row) = 0 Then
                        ' On the first theme and the first student, one blank row per student is
                        ' appended and fila marks where this block starts. Student k then always
                        ' lives at fila + k.
                        If temp.Rows.IndexOf(bw) = 0 And check = 1 Then
                            fila = data.Rows.Count
                            For i = 1 To temp.Rows.Count
                                data.Rows.Add()
                            Next
                        End If
                        If check = 1 Then
                            data.Rows(fila + temp.Rows.IndexOf(bw))(0) = bw.Item(3).ToString
                            ' Column 25 is the student's score. Column 26 is that score turned
                            ' into a performance value against the test's total score.
                            data.Rows(fila + temp.Rows.IndexOf(bw))(25) = Funciones.Puntaje(corr, func, bw.Item(1), bw.Item(0).ToString, prueba.desc, prueba.PtjeAbtas(rutacn, bw.Item(2)))
                            data.Rows(fila + temp.Rows.IndexOf(bw))(26) = Funciones.Rendimiento(data.Rows(fila + temp.Rows.IndexOf(bw))(25), Funciones.PuntajeTotal(corr, func, prueba.PtjeAbtas(rutacn)))
                            If prueba.Tipo = "SIMCE" Then
                                data.Rows(fila + temp.Rows.IndexOf(bw))(27) = Funciones.ResSIMCE(data.Rows(fila + temp.Rows.IndexOf(bw))(26))
                            Else
                                data.Rows(fila + temp.Rows.IndexOf(bw))(27) = 0
                            End If
                            data.Rows(fila + temp.Rows.IndexOf(bw))(28) = CDec(bw.Item(4))
                            ' Example with corte1 = 50, corte2 = 70 and corte3 = 85. A valor of 40
                            ' gives nivel1 and 60 gives nivel2. A valor of 90 gives nivel4 when
                            ' nivs = 4, but nivel3 when nivs = 3 or the test is SIMCE.
                            Dim valor As Decimal = If(prueba.Tipo = "SIMCE", CDec(data.Rows(fila + temp.Rows.IndexOf(bw))(27)), CDec(data.Rows(fila + temp.Rows.IndexOf(bw))(26)))
                            Select Case valor
                                Case Is < corte1
                                    data.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel1
                                Case Is < corte2
                                    data.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel2
                                Case Else
                                    If nivs = 3 Or prueba.Tipo = "SIMCE" Then
                                        data.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel3
                                    ElseIf valor < corte3 Then
                                        data.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel3
                                    Else
                                        data.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel4
                                    End If
                            End Select
                            ' The last column stores the student id so that a later call with
                            ' check other than 1 can find and remove this row.
                            data.Rows(fila + temp.Rows.IndexOf(bw))(data.Columns.Count - 1) = CInt(bw.Item(2))
                        Else
                            ' This scans forward from fila for the row with this student's id and
                            ' deletes it. fila is not reset, so the rows must appear in the same
                            ' name order as temp, at or after the current position.
                            While CInt(data.Rows(fila)(data.Columns.Count - 1)) <> CInt(bw.Item(2))
                                fila += 1
                            End While
                            data.Rows.RemoveAt(fila)
                        End If
                    End If
                    If check = 1 Then
                        ' Theme index t writes to columns 4t + 1 through 4t + 4. For example, t =
                        ' 2 fills columns 9 to 12 and t = 5 fills columns 21 to 24, just before
                        ' the summary column 25.
                        data.Rows(fila + temp.Rows.IndexOf(bw))(4 * esh.Rows.IndexOf(row) + 1) = CInt(dt(0)(0))
                        data.Rows(fila + temp.Rows.IndexOf(bw))(4 * esh.Rows.IndexOf(row) + 2) = CInt(dt(0)(1))
                        data.Rows(fila + temp.Rows.IndexOf(bw))(4 * esh.Rows.IndexOf(row) + 3) = CInt(dt(0)(2))
                        data.Rows(fila + temp.Rows.IndexOf(bw))(4 * esh.Rows.IndexOf(row) + 4) = CInt(dt(0)(3))
                    End If
                ElseIf esh.Rows.IndexOf(row) <= 11 Then
                    ' This repeats the same steps as the data branch for themes 6 to 11, starting
                    ' a new block of rows in data2.
                    If esh.Rows.IndexOf(row) = 6 Then
                        If temp.Rows.IndexOf(bw) = 0 And check = 1 Then
                            fila = data2.Rows.Count
                            For i = 1 To temp.Rows.Count
                                data2.Rows.Add()
                            Next
                        End If
                        If check = 1 Then
                            data2.Rows(fila + temp.Rows.IndexOf(bw))(0) = bw.Item(3).ToString
                            data2.Rows(fila + temp.Rows.IndexOf(bw))(25) = Funciones.Puntaje(corr, func, bw.Item(1), bw.Item(0).ToString, prueba.desc, prueba.PtjeAbtas(rutacn, bw.Item(2)))
                            data2.Rows(fila + temp.Rows.IndexOf(bw))(26) = Funciones.Rendimiento(data2.Rows(fila + temp.Rows.IndexOf(bw))(25), Funciones.PuntajeTotal(corr, func, prueba.PtjeAbtas(rutacn)))
                            If prueba.Tipo = "SIMCE" Then
                                data2.Rows(fila + temp.Rows.IndexOf(bw))(27) = Funciones.ResSIMCE(data2.Rows(fila + temp.Rows.IndexOf(bw))(26))
                            Else
                                data2.Rows(fila + temp.Rows.IndexOf(bw))(27) = 0
                            End If
                            data2.Rows(fila + temp.Rows.IndexOf(bw))(28) = CDec(bw.Item(4))
                            Dim valor As Decimal = If(prueba.Tipo = "SIMCE", CDec(data2.Rows(fila + temp.Rows.IndexOf(bw))(27)), CDec(data2.Rows(fila + temp.Rows.IndexOf(bw))(26)))
                            Select Case valor
                                Case Is < corte1
                                    data2.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel1
                                Case Is < corte2
                                    data2.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel2
                                Case Else
                                    If nivs = 3 Or prueba.Tipo = "SIMCE" Then
                                        data2.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel3
                                    ElseIf valor < corte3 Then
                                        data2.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel3
                                    Else
                                        data2.Rows(fila + temp.Rows.IndexOf(bw))(29) = nivel4
                                    End If
                            End Select
                            data2.Rows(fila + temp.Rows.IndexOf(bw))(data2.Columns.Count - 1) = CInt(bw.Item(2))
                        Else
                            While CInt(data2.Rows(fila)(data2.Columns.Count - 1)) <> CInt(bw.Item(2))
                                fila += 1
                            End While
                            data2.Rows.RemoveAt(fila)
                        End If
                    End If
                    If check = 1 Then
                        ' Theme indices are shifted by 6 here, so theme 6 fills columns 1 to 4 and
                        ' theme 11 fills columns 21 to 24.
                        data2.Rows(fila + temp.Rows.IndexOf(bw))(4 * (esh.Rows.IndexOf(row) - 6) + 1) = CInt(dt(0)(0))
                        data2.Rows(fila + temp.Rows.IndexOf(bw))(4 * (esh.Rows.IndexOf(row) - 6) + 2) = CInt(dt(0)(1))
                        data2.Rows(fila + temp.Rows.IndexOf(bw))(4 * (esh.Rows.IndexOf(row) - 6) + 3) = CInt(dt(0)(2))
                        data2.Rows(fila + temp.Rows.IndexOf(bw))(4 * (esh.Rows.IndexOf(row) - 6) + 4) = CInt(dt(0)(3))
                    End If
                Else
                    ' Exit For leaves only the student loop, and this theme's first student's
                    ' counts were already added to esh above. Each further theme row therefore
                    ' gets its first student's counts and shows this message again.
                    MsgBox("El límite de 12 ejes temáticos y/o habilidades evaluadas fue superado. A nivel de reporte sólo serán visualizados los 12 primeros ejes temáticos y/o habilidades", vbInformation, "Límite alcanzado")
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns False for the listed test types without querying. Otherwise it returns True when the
    ''' ensayo links to more than one distinct subject. On a query error it shows a message and
    ''' returns False.
    ''' </summary>
    Public Shared Function multiAsig(ByVal rutacn As String, ByVal prueba As Estructuras.Prueba) As Boolean
        ' resp stays False unless the query succeeds and finds more than one subject.
        Dim resp As Boolean = False

        If Not (prueba.Tipo = "TP" Or prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Or prueba.Tipo = "Test") Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            ' The inner query lists the distinct subject ids linked to the ensayo, and the outer
            ' query counts them. The table name is built by appending prueba.Tipo, just as the
            ' SIMCE lookup in repLogros does.
            cmd.CommandText = "SELECT COUNT(U.Conteo) FROM (SELECT DISTINCT A.IdAsignatura AS Conteo FROM DistEnsayos" & prueba.Tipo & " D INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE D.IdEnsayo = @ensayo) U"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", prueba.Asig)
            Try
                cn.Open()
                ' A count of 2 or more returns True, while 0 or 1 returns False.
                If CInt(cmd.ExecuteScalar) > 1 Then
                    resp = True
                Else
                    resp = False
                End If
                cn.Close()
            Catch ex As Exception
                MsgBox("B Se produjo un error al contabilizar las asignaturas asociadas a la prueba analizada. Error: " & ErrorToString(), vbCritical, "Error")
                cn.Close()
            End Try
        End If
        Return resp
    End Function

End Class
