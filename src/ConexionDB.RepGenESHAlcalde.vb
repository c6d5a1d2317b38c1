' Accumulates one course's test results into two tables: a summary table (dgv) with group totals
' and levels per row, and a detail table (dgv2) with per-student percentages and levels. The
' method first decides which test id and database to read, switching to the client copy when the
' test has no institutional id. For PSU and SIMCE it also resolves a relation id, and then it
' loads each student's answer string and form. For every dgv row it loads that row's answer key,
' scores every student through Funciones, and adds or removes that student's contribution
' according to check. The student count is kept in the alumnos label's text, so repeated calls for
' several courses build on each other's totals.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports MySql.Data

Partial Public Class ConexionDB


    ''' <summary>
    ''' check acts as a sign. With 1, the course's students are appended to dgv2 and their points
    ''' are added. Any other value multiplies the points by check and deletes the students' rows
    ''' from dgv2, so -1 undoes an earlier call made with 1. With nivel = 0, students are selected
    ''' by course alone.
    ''' </summary>
    Public Shared Sub repGenESHAlcalde(ByVal RutaACTUAL As String, ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal nivel4 As String, ByVal nivs As Integer, ByVal tiporep As String, ByVal prueba As Estructuras.Prueba, ByRef dgv As DataTable, ByRef dgv2 As DataTable, ByVal curso As Integer, ByVal check As Integer, ByVal alumnos As Label, ByVal Cliente As String, Optional ByVal nivel As Integer = 0)

        Dim NombreCliente As String = ObtenerConexionBDCliente(Cliente)

        Dim IDCli2 As Long = prueba.Id

        Dim CambioPrueba As Boolean = False

        ' When getInstitucional returns "-1", the test is read from the client database. IDCli2
        ' becomes the client-side test id from PruebaEnCliente, and CambioPrueba later switches
        ' which sources supply the scoring weights and the answers.
        If prueba.getInstitucional(RutaACTUAL) = "-1" Then
            prueba.IDInstitucional = 0
            CambioPrueba = True
            IDCli2 = Talnevio.ConexionDB.PruebaEnCliente(prueba.Id, prueba.Tipo, NombreCliente)
        End If

        dgv2.DefaultView.Sort = "Nombre ASC"

        Dim InfAlumnosCursos As New DataTable

        ' cn and cmd are declared outside this method and are reused here. The timeout is in
        ' seconds, so slow report queries can run to completion.
        cn.ConnectionString = NombreCliente
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' For PSU and SIMCE, prueba.Asig is treated as the essay id and replaced by the relation
        ' id that links the course's grade to that essay. For other types it is used as the
        ' relation id directly. Any error shows a message and abandons the whole report.
        Dim IDRel2 As Integer = prueba.Asig
        If prueba.Tipo = "PSU" Or prueba.Tipo = "SIMCE" Then
            cmd.CommandText = "SELECT R.IdRel FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayos" & prueba.Tipo & " D ON R.IdRel = D.IdRel INNER JOIN Ensayos" & prueba.Tipo & " E ON D.IdEnsayo = E.IdEnsayo WHERE C.IdCurso = @curso AND E.IdEnsayo = @ensayo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", IDRel2)
            cmd.Parameters.AddWithValue("@curso", curso)
            Try
                cn.Open()
                IDRel2 = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        End If

        ' With nivel = 0, only the course filters the students; otherwise the relation and level
        ' must match too. The result columns are answer string, form, student id and name, in that
        ' order, and the index-based reads below depend on it. Ordering by name fixes the student
        ' order used to place rows in dgv2.
        If nivel = 0 Then
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre FROM Resultados" & prueba.Tipo & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdRel = @rel AND RA.IdNivel = @niv AND RA.IdCurso = @curso ORDER BY A.Nombre"
        End If
        ' All four parameters are added whatever the query text, so the same command serves both
        ' branches.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", IDCli2)
        cmd.Parameters.AddWithValue("@rel", IDRel2)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@niv", nivel)
        Try
            cn.Open()
            InfAlumnosCursos.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        Dim n As Integer = 0
        ' Each dgv row is scored against its own answer key, loaded from Fila.Item(0) and tiporep.
        ' ptje is that key's maximum total and is the denominator of every percentage.
        For Each Fila As DataRow In dgv.Rows
            Dim dgv3() As DataTable = prueba.loadPauta(RutaACTUAL, Fila.Item(0), tiporep)
            Dim cor() As DataTable = Funciones.Correctas(dgv3)
            Dim ptje As Integer = 0
            ptje = Funciones.PuntajeTotal(dgv3, cor, prueba.PtjeAbtas(If(CambioPrueba, RutaACTUAL, NombreCliente)))
            For Each FilaAbtas As DataRow In InfAlumnosCursos.Rows
                Dim info As DataTable
                ' DistResp returns a table whose first row holds the student's points in four
                ' columns. These points are scaled by check and added into columns 3, 5, 7 and 9
                ' of the summary row.
                If CambioPrueba Then
                    info = Funciones.DistResp(cor, FilaAbtas.Item(1), FilaAbtas.Item(0).ToString, dgv3, PtjeAbtasTodas(NombreCliente, FilaAbtas.Item(2), IDCli2, prueba.Tipo, prueba.prega), loadInfoAbtas(RutaACTUAL, prueba.Id, prueba.Tipo, False))
                Else
                    info = Funciones.DistResp(cor, FilaAbtas.Item(1), FilaAbtas.Item(0).ToString, dgv3, prueba.PtjeAbtasTodas(NombreCliente, FilaAbtas.Item(2)), prueba.loadInfoAbtas(NombreCliente, False))
                End If
                'NIVEL
                Fila.Item(3) = CInt(Fila.Item(3)) + check * CInt(info(0)(0))
                'NIVEL+l1pm
                Fila.Item(5) = CInt(Fila.Item(5)) + check * CInt(info(0)(1))
                'NIVEL+l2pm
                Fila.Item(7) = CInt(Fila.Item(7)) + check * CInt(info(0)(2))
                'NIVEL+l3pm
                Fila.Item(9) = CInt(Fila.Item(9)) + check * CInt(info(0)(3))
                ' Student bookkeeping happens only on the first dgv row, so each student is
                ' counted, added or removed once rather than once per row.
                If dgv.Rows.IndexOf(Fila) = 0 Then
                    alumnos.Text = (CInt(alumnos.Text) + check).ToString()
                    ' For the first student of an adding call, n records where this course's block
                    ' starts, and one blank row per student is appended. A student at index i
                    ' therefore lands in row n + i.
                    If InfAlumnosCursos.Rows.IndexOf(FilaAbtas) = 0 And check = 1 Then
                        n = dgv2.Rows.Count
                        For i As Integer = 1 To InfAlumnosCursos.Rows.Count
                            dgv2.Rows.Add()
                        Next
                    End If
                    If check = 1 Then
                        'NOMBRE
                        dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(0) = FilaAbtas.Item(3).ToString
                        'IDALUMNO
                        dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(dgv2.Columns.Count - 1) = CInt(FilaAbtas.Item(2))
                    Else
                        ' When removing, the scan moves forward from n to the row whose last
                        ' column holds this student's id. n is not reset, so later students are
                        ' searched from the last deletion onward.
                        While CInt(dgv2(n)(dgv2.Columns.Count - 1)) <> CInt(FilaAbtas.Item(2))
                            n += 1
                        End While
                        dgv2.Rows.RemoveAt(n)
                    End If
                End If
                'ESTIMADO
                If check = 1 Then
                    'NIVEL (%)
                    dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 1) = Math.Round(CDec((100 * CInt(info(0)(0))) / ptje), 1, MidpointRounding.AwayFromZero)
                    'NIVEL+l1pm (%)
                    dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 2) = Math.Round(CDec((100 * CInt(info(0)(1))) / ptje), 1, MidpointRounding.AwayFromZero)
                    'NIVEL+l2pm (%)
                    dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 3) = Math.Round(CDec((100 * CInt(info(0)(2))) / ptje), 1, MidpointRounding.AwayFromZero)
                    'NIVEL+l3pm (%)
                    dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 4) = Math.Round(CDec((100 * CInt(info(0)(3))) / ptje), 1, MidpointRounding.AwayFromZero)
                    'NIVEL
                    If prueba.Tipo = "SIMCE" Then
                        ' For dgv row k, columns 5k+1 to 5k+4 of the student's row hold
                        ' percentages of ptje, rounded to one decimal away from zero (13 of 40
                        ' points gives 32.5, 1 of 3 gives 33.3), and column 5k+5 receives the
                        ' level. For SIMCE, ResSIMCE first converts the percentage and the result
                        ' is compared as an integer: below corte1 gives nivel1, below corte2 gives
                        ' nivel2, and anything else gives nivel3.
                        Dim ValNivel As Integer = Funciones.ResSIMCE(CDec(dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 1)))
                        Select Case ValNivel
                            Case Is < corte1
                                dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel1
                            Case Is < corte2
                                dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel2
                            Case Else
                                dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel3
                        End Select
                    ElseIf prueba.Tipo = "TP" Or prueba.Tipo = "Curr" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then
                        ' The other listed types compare the percentage itself. With corte1 = 50,
                        ' corte2 = 70, corte3 = 85 and nivs = 4, a value of 78.0 passes the first
                        ' two cases and is below corte3, so it gets nivel3. With nivs = 3,
                        ' anything from corte2 up is nivel3. Types in neither list, such as PSU,
                        ' get no level.
                        Dim ValNivel As Decimal = CDec(dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 1))
                        Select Case ValNivel
                            Case Is < corte1
                                dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel1
                            Case Is < corte2
                                dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel2
                            Case Else
                                If nivs = 3 Then
                                    dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel3
                                Else
                                    If CDec(dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 1)) < corte3 Then
                                        dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel3
                                    Else
                                        dgv2(n + InfAlumnosCursos.Rows.IndexOf(FilaAbtas))(5 * dgv.Rows.IndexOf(Fila) + 5) = nivel4
                                    End If
                                End If
                        End Select
                    End If
                End If
            Next
            ' Group percentages divide the accumulated points by the student count in alumnos
            ' times ptje, so they cover every course added so far; for example, 90 points, 5
            ' students and ptje 20 give 90.0. If that product is zero, the Double division yields
            ' a non-finite value that CDec cannot convert, and the Catch resets the percentages to
            ' 0 and the level to empty.
            Try
                'NIVEL (%)
                Fila.Item(4) = Math.Round(CDec((100 * CInt(Fila.Item(3))) / (CInt(alumnos.Text) * ptje)), 1, MidpointRounding.AwayFromZero)
                'NIVEL
                If prueba.Tipo = "SIMCE" Then
                    ' The same cut rules used for single students apply here to the group
                    ' percentage, and the result is written to the Logro column.
                    Dim ValNivel As Integer = Funciones.ResSIMCE(CDec(Fila.Item(4)))
                    Select Case ValNivel
                        Case Is < corte1
                            Fila.Item("Logro") = nivel1
                        Case Is < corte2
                            Fila.Item("Logro") = nivel2
                        Case Else
                            Fila.Item("Logro") = nivel3
                    End Select
                ElseIf prueba.Tipo = "TP" Or prueba.Tipo = "Curr" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "Test" Or prueba.Tipo = "PME" Then
                    Dim ValNivel As Decimal = CDec(Fila.Item(4))
                    Select Case ValNivel
                        Case Is < corte1
                            Fila.Item("Logro") = nivel1
                        Case Is < corte2
                            Fila.Item("Logro") = nivel2
                        Case Else
                            If nivs = 3 Then
                                Fila.Item("Logro") = nivel3
                            Else
                                If CDec(Fila.Item(4)) < corte3 Then
                                    Fila.Item("Logro") = nivel3
                                Else
                                    Fila.Item("Logro") = nivel4
                                End If
                            End If
                    End Select
                End If
                'NIVEL+l1pm (%)
                Fila.Item(6) = Math.Round(CDec((100 * CInt(Fila.Item(5))) / (CInt(alumnos.Text) * ptje)), 1, MidpointRounding.AwayFromZero)
                'NIVEL+l2pm (%)
                Fila.Item(8) = Math.Round(CDec((100 * CInt(Fila.Item(7))) / (CInt(alumnos.Text) * ptje)), 1, MidpointRounding.AwayFromZero)
                'NIVEL+l3pm (%)
                Fila.Item(10) = Math.Round(CDec((100 * CInt(Fila.Item(9))) / (CInt(alumnos.Text) * ptje)), 1, MidpointRounding.AwayFromZero)
            Catch ex As Exception
                Fila.Item(4) = 0
                Fila.Item("Logro") = ""
                Fila.Item(6) = 0
                Fila.Item(8) = 0
                Fila.Item(10) = 0
            End Try
        Next

        ' Reapplying the sort after rows were appended, filled or removed leaves dgv2's default
        ' view ordered by name.
        dgv2.DefaultView.Sort = "Nombre ASC"

    End Sub

End Class
