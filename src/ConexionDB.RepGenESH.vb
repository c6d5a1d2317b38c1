' Adds one course's students to two result tables for an assessment, or takes them out again. It
' loads each student's response string, form and name for the course. Each response is scored
' against the answer key that every dgv row selects through its first column. Check times four
' counts is added to that dgv row, and the row's percentages are then recomputed over the student
' count held in the alumnos label. When check is 1, each student also gets a dgv2 row with four
' percentages and a level for each dgv row; otherwise that student's dgv2 row is removed.
Imports MySql.Data.MySqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.xml

Partial Public Class ConexionDB

    ''' <summary>
    ''' Uses the shared connection and command. dgv and dgv2 are changed in place, and alumnos.Text
    ''' must hold an integer, since it is read and rewritten as the running student count.
    ''' </summary>
    Public Shared Sub repGenESH(ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal nivel4 As String, ByVal nivs As Integer, ByVal rutacn As String, ByVal tiporep As String, ByVal prueba As Estructuras.Prueba, ByRef dgv As DataTable, ByRef dgv2 As DataTable, ByVal curso As Integer, ByVal check As Integer, ByVal alumnos As Label, Optional ByVal nivel As Integer = 0)

        dgv2.DefaultView.Sort = "Nombre ASC"

        Dim Resp1 As DataTable, dist, PautaCorr As DataTable()
        Dim resp, row As DataRow
        Dim Tabla2 As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim asig As Integer = prueba.Asig
        Dim i As Integer

        ' PSU and SIMCE results are keyed by a relation id rather than by prueba.Asig. That id is
        ' looked up from the course's grade and the essay, and it replaces asig before the @rel
        ' parameter is bound.
        If prueba.Tipo = "PSU" Or prueba.Tipo = "SIMCE" Then

            cmd.CommandText = "SELECT R.IdRel FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayos" & prueba.Tipo & " D ON R.IdRel = D.IdRel INNER JOIN Ensayos" & prueba.Tipo & " E ON D.IdEnsayo = E.IdEnsayo WHERE C.IdCurso = @curso AND E.IdEnsayo = @ensayo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", asig)
            cmd.Parameters.AddWithValue("@curso", curso)

            Try
                cn.Open()
                ' CInt of an empty scalar gives 0. So a course with no matching relation goes on
                ' with asig = 0 instead of stopping.
                asig = CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

        End If

        ' With nivel 0 only the course filters the students; otherwise the relation and level must
        ' match too. Both branches order rows by name, which fixes the order in which students are
        ' appended to dgv2.
        If nivel = 0 Then
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdRel = @rel AND RA.IdNivel = @niv AND RA.IdCurso = @curso ORDER BY A.Nombre"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", prueba.Id)
        cmd.Parameters.AddWithValue("@rel", asig)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@niv", nivel)

        Try
            cn.Open()
            Tabla2.Load(cmd.ExecuteReader)
            cn.Close()
        Catch es As Exception
            MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' This is the start index of this batch in dgv2. It is set before rows are appended; when
        ' removing, it is the cursor that advances during the search.
        Dim sr As Integer = 0

        For Each resp In dgv.Rows

            ' Each dgv row reloads its own answer key, so a student's response is scored once per
            ' dgv row.
            PautaCorr = prueba.loadPauta(rutacn, CInt(resp(0)), tiporep)
            dist = Funciones.Correctas(PautaCorr)

            For Each row In Tabla2.Rows

                ' Column 0 is the response string, 1 the form, 2 the student id and 3 the name.
                ' Row 0 of Resp1 supplies the four counts used below.
                Resp1 = Funciones.DistResp(dist, CInt(row(1)), row(0).ToString, PautaCorr, prueba.PtjeAbtasTodas(rutacn, CLng(row(2).ToString)), prueba.loadInfoAbtas(rutacn, False))

                ' The counts accumulate in odd columns 3, 5, 7 and 9. A check other than 1 scales
                ' them, so check = -1 subtracts a previously added batch.
                resp(3) = CInt(resp(3)) + check * CInt(Resp1(0)(0))
                resp(5) = CInt(resp(5)) + check * CInt(Resp1(0)(1))
                resp(7) = CInt(resp(7)) + check * CInt(Resp1(0)(2))
                resp(9) = CInt(resp(9)) + check * CInt(Resp1(0)(3))

                ' Only the first dgv row changes the student count and dgv2 membership, so each
                ' student is counted and listed once.
                If dgv.Rows.IndexOf(resp) = 0 Then

                    alumnos.Text = (CInt(alumnos.Text) + check).ToString

                    If Tabla2.Rows.IndexOf(row) = 0 And check = 1 Then

                        ' For the first student, one blank row per loaded student is appended
                        ' after the existing rows. Student at index j then lives in dgv2 row sr +
                        ' j.
                        sr = dgv2.Rows.Count
                        For i = 1 To Tabla2.Rows.Count
                            dgv2.Rows.Add()
                        Next

                    End If

                    If check = 1 Then

                        dgv2(sr + Tabla2.Rows.IndexOf(row))(0) = row(3).ToString
                        dgv2(sr + Tabla2.Rows.IndexOf(row))(dgv2.Columns.Count - 1) = CInt(row(2))

                    Else

                        ' Searches forward from sr for the row whose last column holds this
                        ' student id. It relies on the id being present at or after sr.
                        While Not CInt(dgv2(sr)(dgv2.Columns.Count - 1)) = CInt(row(2))
                            sr += 1
                        End While

                        dgv2.Rows.RemoveAt(sr)

                    End If

                End If

                ' Only an added batch writes per-student values. Removed students have already
                ' lost their dgv2 rows.
                If check = 1 Then
                    ' Procedimiento ESH

                    dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 1) = Decimal.Round(100 * CInt(Resp1(0)(0)) / CInt(resp(2)), 1, MidpointRounding.AwayFromZero)
                    ' Each dgv row k owns five dgv2 columns, 5k+1 to 5k+5. For example, k = 2 uses
                    ' columns 11 to 15. Each percentage is the count over resp(2), so 7 of 9 gives
                    ' 77.8.
                    dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 2) = Decimal.Round(100 * CInt(Resp1(0)(1)) / CInt(resp(2)), 1, MidpointRounding.AwayFromZero)
                    dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 3) = Decimal.Round(100 * CInt(Resp1(0)(2)) / CInt(resp(2)), 1, MidpointRounding.AwayFromZero)
                    dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 4) = Decimal.Round(100 * CInt(Resp1(0)(3)) / CInt(resp(2)), 1, MidpointRounding.AwayFromZero)

                    If prueba.Tipo = "SIMCE" Then

                        ' For SIMCE the first percentage is converted by ResSIMCE before it is
                        ' compared, and only three levels exist.
                        Select Case Funciones.ResSIMCE(CDec(dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 1)))
                            Case Is < corte1
                                dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel1
                            Case Is < corte2
                                dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel2
                            Case Else
                                dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel3
                        End Select

                    ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then

                        ' Bands are strict upper bounds. With corte1=50, corte2=70, corte3=85 and
                        ' nivs=4, 80 gives nivel3 and 85 gives nivel4. Other test types get no
                        ' level.
                        Select Case CDec(dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 1))
                            Case Is < corte1
                                dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel1
                            Case Is < corte2
                                dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel2
                            Case Else
                                If nivs = 3 Then
                                    dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel3
                                Else
                                    If CDec(dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 1)) < corte3 Then
                                        dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel3
                                    Else
                                        dgv2(sr + Tabla2.Rows.IndexOf(row))(5 * dgv.Rows.IndexOf(resp) + 5) = nivel4
                                    End If
                                End If
                        End Select

                    End If

                End If

            Next

            Try
                ' The course percentage is the count over students times resp(2). For example, 45
                ' with 10 students and 6 gives 75.0.
                resp(4) = Decimal.Round(100 * CInt(resp(3)) / (CInt(alumnos.Text) * CInt(resp(2))), 1, MidpointRounding.AwayFromZero)

                If prueba.Tipo = "SIMCE" Then

                    Select Case Funciones.ResSIMCE(CDec(resp(4)))
                        Case Is < corte1
                            resp("Logro") = nivel1
                        Case Is < corte2
                            resp("Logro") = nivel2
                        Case Else
                            resp("Logro") = nivel3
                    End Select

                ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then

                    Select Case CDec(resp(4))
                        Case Is < corte1
                            resp("Logro") = nivel1
                        Case Is < corte2
                            resp("Logro") = nivel2
                        Case Else
                            If nivs = 3 Then
                                resp("Logro") = nivel3
                            Else
                                If CDec(resp(4)) < corte3 Then
                                    resp("Logro") = nivel3
                                Else
                                    resp("Logro") = nivel4
                                End If
                            End If
                    End Select

                End If

                ' The other three counts use the same denominator, so all four percentages share
                ' the updated student count.
                resp(6) = Decimal.Round(100 * CInt(resp(5)) / (CInt(alumnos.Text) * CInt(resp(2))), 1, MidpointRounding.AwayFromZero)
                resp(8) = Decimal.Round(100 * CInt(resp(7)) / (CInt(alumnos.Text) * CInt(resp(2))), 1, MidpointRounding.AwayFromZero)
                resp(10) = Decimal.Round(100 * CInt(resp(9)) / (CInt(alumnos.Text) * CInt(resp(2))), 1, MidpointRounding.AwayFromZero)

            Catch ex As Exception

                ' Any failure resets the row's percentages and level. One example is a zero
                ' student count, which makes the quotient infinite or undefined and impossible to
                ' convert to Decimal.
                resp(4) = 0
                resp("Logro") = ""
                resp(6) = 0
                resp(8) = 0
                resp(10) = 0

            End Try

        Next

        ' The sort applies only to the default view. The row indexes used above refer to insertion
        ' order.
        dgv2.DefaultView.Sort = "Nombre ASC"

    End Sub

End Class
