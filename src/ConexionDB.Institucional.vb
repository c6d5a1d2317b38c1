' Builds a course-by-course achievement report for a test and reads how tests are linked through
' the Institucional column of the Pruebas tables. repGenESHAlcalde22 loads each student's answers
' from the client database and scores them against each answer key row of dgv. It adds the
' course's totals into those rows and fills one row per student in dgv2, then turns each student's
' levels into a Rendimiento and a Nota. repGenESHAlcalde22 and numeroInstitucional reset the
' class-level cn and cmd before use, and IdPruebasDesdeInstitucional does the same to cmd.
Imports MySql.Data.MySqlClient
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class ConexionDB

    ''' <summary>
    ''' check multiplies every contribution: 1 adds the course's totals and appends its students to
    ''' dgv2, and any other value is applied as that multiplier while the course's students are
    ''' removed from dgv2. In each dgv row, column 0 selects the answer key, columns 3, 5, 7 and 9
    ''' hold running sums, columns 4, 6, 8 and 10 hold percentages, and "exigencia" scales them.
    ''' </summary>
    Public Shared Sub repGenESHAlcalde22(ByVal rutaActual As String, ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal nivel4 As String, ByVal nivs As Integer, ByVal tiporep As String, ByVal prueba As Talnevio.Estructuras.Prueba, ByRef dgv As System.Data.DataTable, ByRef dgv2 As System.Data.DataTable, ByVal curso As Integer, ByVal check As Integer, ByVal alumnos As Label, Optional ByVal nivel As Integer = 0, Optional ByVal Cliente As Integer = 0)
        Dim ruta As String = ConexionDB.ObtenerConexionBDCliente(Cliente)
        Dim idori As Long = prueba.Id
        Dim es As Boolean = False

        ' A result of "-1" marks the test as client-side: idori is remapped to the client's test
        ' id, and es later routes the scoring helpers to the client database.
        Dim instit As String = prueba.getInstitucional(rutaActual)
        If instit = "-1" Then
            prueba.IDInstitucional = 0
            es = True
            idori = ConexionDB.PruebaEnCliente(prueba.Id, prueba.Tipo, ruta)
        End If
        dgv2.DefaultView.Sort = "Nombre ASC"
        Dim dt As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim ensayo As Integer = prueba.Asig
        ' For PSU and SIMCE, ensayo is replaced by the IdRel linking this course's grade to the
        ' essay, and that value is later bound to @rel. If no row matches, ExecuteScalar returns
        ' Nothing, which converts to 0.
        If prueba.Tipo = "PSU" Or prueba.Tipo = "SIMCE" Then
            cmd.CommandText = "SELECT R.IdRel FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayos" & prueba.Tipo & " D ON R.IdRel = D.IdRel INNER JOIN Ensayos" & prueba.Tipo & " E ON D.IdEnsayo = E.IdEnsayo WHERE C.IdCurso = @curso AND E.IdEnsayo = @ensayo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", ensayo)
            cmd.Parameters.AddWithValue("@curso", curso)
            Try
                cn.Open()
                ensayo = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

        End If
        ' With nivel 0 only the test and course filter the results; otherwise IdRel and IdNivel
        ' must match too. All four parameters are bound in both cases.
        If nivel = 0 Then
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdRel = @rel AND RA.IdNivel = @niv AND RA.IdCurso = @curso ORDER BY A.Nombre"

        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", idori)
        cmd.Parameters.AddWithValue("@rel", ensayo)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@niv", nivel)
        Try
            cn.Open()
            ' Columns are read by position below: 0 Respuesta, 1 Forma, 2 IdAlumno, 3 Nombre.
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' Row of dgv2 where this course's block of students starts. Removal advances it while
        ' searching.
        Dim h As Integer = 0

        ' Each dgv row has its own answer key and total score, so every student is rescored once
        ' per dgv row.
        For Each fila As DataRow In dgv.Rows
            Dim pauta() As System.Data.DataTable
            pauta = prueba.loadPauta(rutaActual, fila(0), tiporep)
            Dim dtCorrectas() As DataTable = Correctas(pauta)
            Dim puntaje As Integer = 0
            puntaje = PuntajeTotal(pauta, dtCorrectas, prueba.PtjeAbtas(If(es, rutaActual, ruta)))
            For Each filaa As DataRow In dt.Rows
                Dim distribucion As System.Data.DataTable
                If es Then
                    distribucion = DistResp(dtCorrectas, filaa(1), filaa(0).ToString, pauta, PtjeAbtasTodas(ruta, filaa(2), idori, prueba.Tipo, prueba.prega), loadInfoAbtas(rutaActual, prueba.Id, prueba.Tipo, False))
                Else
                    distribucion = DistResp(dtCorrectas, filaa(1), filaa(0).ToString, pauta, prueba.PtjeAbtasTodas(ruta, filaa(2)), prueba.loadInfoAbtas(ruta, False))
                End If
                ' Adds the four distribution values for this student into the running sums,
                ' negated or scaled by check.
                fila(3) = CInt(fila(3)) + check * CInt(distribucion(0)(0))
                fila(5) = CInt(fila(5)) + check * CInt(distribucion(0)(1))
                fila(7) = CInt(fila(7)) + check * CInt(distribucion(0)(2))
                fila(9) = CInt(fila(9)) + check * CInt(distribucion(0)(3))

                ' Per-student bookkeeping runs only during the first dgv row, so each student is
                ' counted and listed once.
                If dgv.Rows.IndexOf(fila) = 0 Then
                    alumnos.Text = (CInt(alumnos.Text) + check).ToString
                    ' Appends one empty row per student after the existing rows, so the student at
                    ' index k of dt lands in row h+k.
                    If dt.Rows.IndexOf(filaa) = 0 And check = 1 Then
                        h = dgv2.Rows.Count
                        For i As Integer = 1 To dt.Rows.Count
                            dgv2.Rows.Add()
                        Next
                    End If
                    If check = 1 Then
                        dgv2(h + dt.Rows.IndexOf(filaa))(0) = filaa(3).ToString
                        ' The IdAlumno stored in the third column from the end is the key used to
                        ' find the row again on removal.
                        dgv2(h + dt.Rows.IndexOf(filaa))(dgv2.Columns.Count - 3) = CInt(filaa(2))
                    Else
                        ' Rows keep their insertion order, so scanning forward from the previous
                        ' match reaches the next student. After a removal, later rows shift up
                        ' into h.
                        While CInt(dgv2(h)(dgv2.Columns.Count - 3).ToString) <> CInt(filaa(2))
                            h = h + 1
                        End While
                        dgv2.Rows.RemoveAt(h)

                    End If
                End If
                ' Each dgv row k owns columns 5k+1 to 5k+5 of a student row. For example, 30 of 40
                ' points gives nota 75.0, which with exigencia 60 stores 45 in column 5k+1.
                If check = 1 Then
                    Dim nota As Decimal
                    nota = Decimal.Round(100 * CInt(distribucion(0)(0)) / puntaje, 1, MidpointRounding.AwayFromZero)

                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 1) = nota * fila("exigencia") / 100
                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 2) = Decimal.Round(100 * CInt(distribucion(0)(1)) / puntaje, 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 3) = Decimal.Round(100 * CInt(distribucion(0)(2)) / puntaje, 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 4) = distribucion(0)(0)
                    If prueba.Tipo = "SIMCE" Then
                        ' SIMCE levels compare ResSIMCE(nota) with the cut points rather than the
                        ' raw percentage.
                        Select Case ResSIMCE(nota)
                            Case Is < corte1
                                dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel1
                            Case Is < corte2
                                dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel2
                            Case Else
                                dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel3
                        End Select
                    ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then
                        ' Cases are tested in order, so a zero nota is caught first. It becomes
                        ' "O" only when distribution values 0 and 1 are both zero; otherwise it
                        ' falls to nivel1.
                        Select Case nota
                            Case 0
                                If distribucion(0)(0) = 0 And distribucion(0)(1) = 0 Then
                                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = "O"
                                Else
                                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel1
                                End If
                            Case Is < corte1
                                dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel1
                            Case Is < corte2
                                dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel2
                            Case Else
                                ' With three levels corte3 is ignored, and everything from corte2
                                ' up is nivel3.
                                If nivs = 3 Then
                                    dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel3
                                Else
                                    If nota < corte3 Then
                                        dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel3
                                    Else
                                        dgv2(h + dt.Rows.IndexOf(filaa))(5 * dgv.Rows.IndexOf(fila) + 5) = nivel4
                                    End If
                                End If

                        End Select
                    End If
                End If
            Next
            Try
                ' This unscaled percentage is used only to choose Logro and is overwritten below.
                ' For example, 90 points over 3 students with puntaje 40 gives 90*100/120 = 75.0.
                fila(4) = Decimal.Round(100 * CInt(fila(3)) / (CInt(alumnos.Text) * puntaje), 1, MidpointRounding.AwayFromZero)
                If prueba.Tipo = "SIMCE" Then
                    Select Case ResSIMCE(fila(4))
                        Case Is < corte1
                            fila("Logro") = nivel1
                        Case Is < corte2
                            fila("Logro") = nivel2
                        Case Else
                            fila("Logro") = nivel3
                    End Select
                ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then
                    Select Case CDec(fila(4))
                        Case Is < corte1
                            fila("Logro") = nivel1
                        Case Is < corte2
                            fila("Logro") = nivel2
                        Case Else
                            If nivs = 3 Then
                                fila("Logro") = nivel3
                            Else
                                If CDec(fila(4)) < corte3 Then
                                    fila("Logro") = nivel3
                                Else
                                    fila("Logro") = nivel4
                                End If
                            End If
                    End Select
                End If
                fila(4) = Decimal.Round(100 * CInt(fila(3)) / (CInt(alumnos.Text) * puntaje), 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
                fila(6) = Decimal.Round(100 * CInt(fila(5)) / (CInt(alumnos.Text) * puntaje), 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
                fila(8) = Decimal.Round(100 * CInt(fila(7)) / (CInt(alumnos.Text) * puntaje), 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
                fila(10) = Decimal.Round(100 * CInt(fila(9)) / (CInt(alumnos.Text) * puntaje), 1, MidpointRounding.AwayFromZero) * fila("exigencia") / 100
            Catch ex As Exception
                ' Any exception in the block, for instance a zero student count or zero puntaje
                ' making the division unconvertible, leaves the row with zero percentages and an
                ' empty Logro.
                fila(4) = 0
                fila("Logro") = ""
                fila(6) = 0
                fila(8) = 0
                fila(10) = 0
            End Try
        Next
        ' Column 5j holds the level a student reached on dgv row j-1. That level earns a share of
        ' that row's exigencia, and the shares add up to the student's Rendimiento.
        For i As Integer = 0 To dgv2.Rows.Count - 1
            Dim nt As Integer = 0
            For j As Integer = 1 To dgv.Rows.Count
                If dgv2.Rows(i)(5 * j).ToString = nivel3 Then
                    nt += dgv.Rows(j - 1)("exigencia")
                ElseIf dgv2.Rows(i)(5 * j).ToString = nivel2 Then
                    ' For example, with exigencia 50 and p4 60, nivel2 adds 30 and nivel1 adds 20.
                    ' nt is an Integer, so each fractional share is rounded as it is added.
                    nt += dgv.Rows(j - 1)("exigencia") * prueba.p4 / 100
                ElseIf dgv2.Rows(i)(5 * j).ToString = nivel1 Then
                    ' 40 + (60 - p4) equals 100 - p4.
                    nt += dgv.Rows(j - 1)("exigencia") * (40 + (60 - prueba.p4)) / 100
                Else
                    ' nivel4, "O" and empty levels contribute nothing.
                    nt += 0
                End If
            Next
            dgv2.Rows(i)("Rendimiento") = nt

            ' The grade is derived from the integer Rendimiento using the test's p4, p7 and
            ' minimum grade.
            dgv2.Rows(i)("Nota") = NotaEdu(nt, prueba.p4, prueba.p7, Convert.ToInt32(prueba.notamin))
        Next
        ' Sorting the default view only changes how dgv2 is viewed; the stored row order stays the
        ' insertion order used by the removal search.
        dgv2.DefaultView.Sort = "Nombre ASC"
    End Sub
    ''' <summary>
    ''' Returns the IdPrueba of a test whose Institucional column equals id, or "0" when the lookup
    ''' fails.
    ''' </summary>
    Public Shared Function IdPruebasDesdeInstitucional(ByVal id As Long, ByVal Tipo As String, ByVal Ruta As String) As String
        Dim cn As New MySqlConnection
        Dim dr As MySqlDataReader
        Dim str As String = ""
        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Only the first matching row is read, so if several tests share the Institucional value,
        ' the rest are ignored.
        cmd.CommandText = "SELECT IdPrueba FROM Pruebas" & Tipo & " where Institucional=" & id
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            cn.Open()
            dr = cmd.ExecuteReader
            ' With no matching row, Read returns False, GetString throws, and the catch returns
            ' "0".
            dr.Read()
            str = dr.GetString(0)
            cn.Close()
        Catch ex As Exception
            str = "0"
            cn.Close()
        End Try
        Return str
    End Function

    ''' <summary>
    ''' Shows a message and returns "0" when the lookup fails.
    ''' </summary>
    Public Shared Function EsInstitucional(ByVal id As Long, ByVal Tipo As String, ByVal Ruta As String) As String
        ' Uses its own connection and command, so the class-level cn and cmd are left untouched.
        Dim cn As New MySqlConnection
        Dim dr As MySqlDataReader
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim str As String = "0"
        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Institucional FROM Pruebas" & Tipo & " where IdPrueba=" & id
        cmd.Parameters.Clear()
        Try
            cn.Open()
            dr = cmd.ExecuteReader
            ' With no row for this id, GetString throws, so an unknown test also produces the
            ' message.
            dr.Read()
            str = dr.GetString(0)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtener Institucional de la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Runs the same query as EsInstitucional but silently, returning "0" on any failure. It uses
    ''' the class-level cn and cmd and closes the connection in Finally, whether or not the read
    ''' succeeds.
    ''' </summary>
    Public Shared Function numeroInstitucional(ByVal id As Long, ByVal Tipo As String, ByVal Ruta As String) As String
        Dim str As String = ""
        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Institucional FROM Pruebas" & Tipo & " where IdPrueba=" & id
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim dr As MySqlDataReader = cmd.ExecuteReader
            dr.Read()
            Dim ins As String = dr.GetString(0)
            str = ins
        Catch ex As Exception
            str = "0"
        Finally
            cn.Close()
        End Try

        Return str

    End Function

End Class
