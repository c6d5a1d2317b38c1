' Builds or withdraws one course's per-student rows in the mayor's achievement report and keeps
' running totals for each thematic axis or skill. It first resolves the test identifier and, for
' SIMCE tests, the subject-grade relation. It then loads the students' answers for the course and
' checks them against the answer key of each axis listed in esh. The first six axes fill the
' caller's data table and axes seven to twelve fill data2, each in the same column layout. When
' check is 1 the course's students are added; any other value takes their rows back out and scales
' the esh totals by check.
Imports System
Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class ConexionDB

    Public Shared Sub repLogrosAlcalde(ByVal IdCliente As Long, ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String, ByVal nivel4 As String, ByVal nivs As Integer, ByVal rutacn As String, ByVal tiporep As String, ByVal prueba As Estructuras.Prueba, ByVal esh As DataTable, ByRef data As DataTable, ByRef data2 As DataTable, ByVal curso As Integer, ByVal check As Integer, Optional nivel As Integer = 0)
        Dim cs As String = ObtenerConexionBDCliente(IdCliente)
        Dim idnp As Long = prueba.Id
        Dim inst As Boolean = False
        Dim pautain As DataTable()

        'Institucional
        Dim ninst As String = prueba.getInstitucional(rutacn)
        If ninst = "-1" Then
            inst = True
            prueba.IDInstitucional = 0
            idnp = PruebaEnCliente(prueba.Id, prueba.Tipo, cs)
        End If

        Dim dt As New DataTable
        cn.ConnectionString = cs
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Outside SIMCE the relation stays as prueba.Asig. For SIMCE, Asig is sent as the essay id
        ' and replaced by the IdRel that links this course's grade to that essay.
        Dim idrel As Integer = prueba.Asig
        If prueba.Tipo = "SIMCE" Then
            cmd.CommandText = "SELECT R.IdRel FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayos" + prueba.Tipo + " D ON R.IdRel = D.IdRel INNER JOIN Ensayos" + prueba.Tipo + " E ON D.IdEnsayo = E.IdEnsayo WHERE C.IdCurso = @curso AND E.IdEnsayo = @ensayo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", idrel)
            cmd.Parameters.AddWithValue("@curso", curso)
            Try
                cn.Open()
                idrel = CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                ' On any failure a message is shown and the method returns before touching data,
                ' data2 or esh.
                MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        End If

        ' A nivel of 0 selects every student of the course. Otherwise rows are also filtered by
        ' relation and level. Results are sorted by student name, and the removal path depends on
        ' that order.
        If nivel = 0 Then
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre, R.Nota FROM Resultados" + prueba.Tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdCurso = @curso ORDER BY A.Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT R.Respuesta, R.Forma, R.IdAlumno, A.Nombre, R.Nota FROM Resultados" + prueba.Tipo + " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Alumnos A ON RA.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND RA.IdRel = @rel AND RA.IdNivel = @niv AND RA.IdCurso = @curso ORDER BY A.Nombre"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", idnp)
        cmd.Parameters.AddWithValue("@rel", idrel)
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@niv", nivel)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas para los cursos asignados en la prueba analizada. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        ' The full answer key (pauta, cp) gives each student's overall score. Each axis then loads
        ' its own partial key inside the loop.
        Dim pauta() As DataTable = prueba.loadPauta(rutacn)
        Dim cp() As DataTable = Funciones.Correctas(pauta)

        ' Index of the first report row that belongs to this course. The same variable is also the
        ' search cursor when rows are removed.
        Dim auxctd As Integer = 0
        ' Column 0 of each esh row is the axis id. Columns 3, 5, 7 and 9 hold the course-wide
        ' totals of the four counts returned by DistResp.
        For Each rwes As DataRow In esh.Rows
            pautain = prueba.loadPauta(rutacn, CInt(rwes(0)), tiporep)
            Dim cpin() As DataTable = Funciones.Correctas(pautain)

            For Each rws As DataRow In dt.Rows
                Dim totesh As DataTable
                If inst Then
                    totesh = Funciones.DistResp(cpin, CInt(rws(1)), rws(0).ToString, pautain, PtjeAbtasTodas(cs, CLng(rws("IdAlumno")), idnp, prueba.Tipo, prueba.prega), prueba.loadInfoAbtas(rutacn, False))
                Else
                    totesh = Funciones.DistResp(cpin, CInt(rws(1)), rws(0).ToString, pautain, prueba.PtjeAbtasTodas(rutacn, CLng(rws("IdAlumno"))), prueba.loadInfoAbtas(rutacn, False))
                End If

                ' The first row of totesh carries the four answer counts for this student on this
                ' axis. Multiplying by check adds them when check is 1 and subtracts them when
                ' check is -1.
                rwes(3) = CInt(rwes(3)) + check * CInt(totesh(0)(0))
                rwes(5) = CInt(rwes(5)) + check * CInt(totesh(0)(1))
                rwes(7) = CInt(rwes(7)) + check * CInt(totesh(0)(2))
                rwes(9) = CInt(rwes(9)) + check * CInt(totesh(0)(3))

                ' Axis positions 0–5 go to data and 6–11 go to data2. Each axis takes four
                ' consecutive columns starting at column 4*position+1. Position 2, for example,
                ' fills columns 9 to 12, and position 8 fills the same columns in data2.
                If esh.Rows.IndexOf(rwes) <= 5 Then

                    ' Per-student summary columns are written only once, while the first axis of
                    ' the table is processed.
                    If esh.Rows.IndexOf(rwes) = 0 Then
                        ' For the first student, empty rows for the whole course are appended
                        ' after any rows left by earlier calls. Row auxctd + i then belongs to the
                        ' i-th student of dt.
                        If dt.Rows.IndexOf(rws) = 0 And check = 1 Then
                            auxctd = data.Rows.Count

                            For y As Integer = 1 To dt.Rows.Count
                                data.Rows.Add()
                            Next
                        End If

                        If check = 1 Then
                            ' Layout: column 0 name, 1–24 axis counts, 25 score, 26 performance,
                            ' 27 SIMCE score or 0, 28 stored grade, 29 achievement level, and the
                            ' last column the student id.
                            data(auxctd + dt.Rows.IndexOf(rws))(0) = rws(3).ToString

                            If inst Then data(auxctd + dt.Rows.IndexOf(rws))(25) = Funciones.Puntaje(pauta, cp, CInt(rws(1)), rws(0).ToString, prueba.desc, PtjeAbtas(cs, CLng(rws(2)), idnp, prueba.Tipo, prueba.prega))
                            If Not inst Then data(auxctd + dt.Rows.IndexOf(rws))(25) = Funciones.Puntaje(pauta, cp, CInt(rws(1)), rws(0).ToString, prueba.desc, prueba.PtjeAbtas(rutacn, CLng(rws(2))))

                            data(auxctd + dt.Rows.IndexOf(rws))(26) = Funciones.Rendimiento(CDec(data(auxctd + dt.Rows.IndexOf(rws))(25)), Funciones.PuntajeTotal(pauta, cp, prueba.PtjeAbtas(rutacn)))
                            If prueba.Tipo = "SIMCE" Then
                                data(auxctd + dt.Rows.IndexOf(rws))(27) = Funciones.ResSIMCE(CDec(data(auxctd + dt.Rows.IndexOf(rws))(26)))
                            Else
                                data(auxctd + dt.Rows.IndexOf(rws))(27) = 0
                            End If
                            data(auxctd + dt.Rows.IndexOf(rws))(28) = CDec(rws(4))
                            Dim res As Decimal
                            If prueba.Tipo = "SIMCE" Then
                                res = CDec(data(auxctd + dt.Rows.IndexOf(rws))(27))
                            Else
                                res = CDec(data(auxctd + dt.Rows.IndexOf(rws))(26))
                            End If
                            ' The level is set by thresholds on res. With corte1=50, corte2=70,
                            ' corte3=85 and nivs=4, a res of 40 gives nivel1, 60 gives nivel2, 80
                            ' gives nivel3 and 90 gives nivel4.
                            Select Case res
                                Case Is < corte1
                                    data(auxctd + dt.Rows.IndexOf(rws))(29) = nivel1
                                Case Is < corte2
                                    data(auxctd + dt.Rows.IndexOf(rws))(29) = nivel2
                                Case Else
                                    ' With three levels, or for SIMCE, everything from corte2
                                    ' upward is nivel3 and corte3 is ignored.
                                    If nivs = 3 Or prueba.Tipo = "SIMCE" Then
                                        data(auxctd + dt.Rows.IndexOf(rws))(29) = nivel3
                                        Exit Select
                                    End If

                                    If res < corte3 Then
                                        data(auxctd + dt.Rows.IndexOf(rws))(29) = nivel3
                                    Else
                                        data(auxctd + dt.Rows.IndexOf(rws))(29) = nivel4
                                    End If
                            End Select

                            ' The student id is stored in the last column so a later call can find
                            ' and remove this row.
                            data(auxctd + dt.Rows.IndexOf(rws))(data.Columns.Count - 1) = CInt(rws(2))
                        Else
                            ' The search moves forward from auxctd until the row with this
                            ' student's id is found, and that row is then removed. The next
                            ' student's search continues from the same position, so rows must
                            ' appear in the same name order in which they were added. If no row
                            ' matches, the search runs past the end of the table.
                            Do Until CInt(data(auxctd)(data.Columns.Count - 1)) = CInt(rws(2))
                                auxctd += 1
                            Loop

                            data.Rows.RemoveAt(auxctd)
                        End If
                    End If

                    ' Skipped during removal, because the row no longer exists and auxctd no
                    ' longer points at this course's block.
                    If check = 1 Then
                        data(auxctd + dt.Rows.IndexOf(rws))(4 * esh.Rows.IndexOf(rwes) + 1) = CInt(totesh(0)(0))
                        data(auxctd + dt.Rows.IndexOf(rws))(4 * esh.Rows.IndexOf(rwes) + 2) = CInt(totesh(0)(1))
                        data(auxctd + dt.Rows.IndexOf(rws))(4 * esh.Rows.IndexOf(rwes) + 3) = CInt(totesh(0)(2))
                        data(auxctd + dt.Rows.IndexOf(rws))(4 * esh.Rows.IndexOf(rwes) + 4) = CInt(totesh(0)(3))
                    End If
                ElseIf esh.Rows.IndexOf(rwes) <= 11 Then
                    If esh.Rows.IndexOf(rwes) = 6 Then
                        If dt.Rows.IndexOf(rws) = 0 And check = 1 Then
                            ' Same process as for data, started at axis position 6, so data2 gets
                            ' its own block of rows and its own auxctd offset.
                            auxctd = data2.Rows.Count

                            For y As Integer = 1 To dt.Rows.Count
                                data2.Rows.Add()
                            Next
                        End If

                        If check = 1 Then
                            data2(auxctd + dt.Rows.IndexOf(rws))(0) = rws(3).ToString

                            ' The missing-answer scores come from the client database for
                            ' institutional tests and from the files otherwise, the same choice
                            ' made for data.
                            data2(auxctd + dt.Rows.IndexOf(rws))(25) = Funciones.Puntaje(pauta, cp, CInt(rws(1)), rws(0).ToString, prueba.desc, If(inst, PtjeAbtas(cs, CLng(rws(2)), idnp, prueba.Tipo, prueba.prega), prueba.PtjeAbtas(rutacn, CLng(rws(2)))))
                            data2(auxctd + dt.Rows.IndexOf(rws))(26) = Funciones.Rendimiento(CDec(data2(auxctd + dt.Rows.IndexOf(rws))(25)), Funciones.PuntajeTotal(pauta, cp, prueba.PtjeAbtas(rutacn)))

                            If prueba.Tipo = "SIMCE" Then
                                data2(auxctd + dt.Rows.IndexOf(rws))(27) = Funciones.ResSIMCE(CDec(data2(auxctd + dt.Rows.IndexOf(rws))(26)))
                            Else
                                data2(auxctd + dt.Rows.IndexOf(rws))(27) = 0
                            End If
                            data2(auxctd + dt.Rows.IndexOf(rws))(28) = CDec(rws(4))
                            Dim res As Decimal
                            If prueba.Tipo = "SIMCE" Then
                                res = CDec(data2(auxctd + dt.Rows.IndexOf(rws))(27))
                            Else
                                res = CDec(data2(auxctd + dt.Rows.IndexOf(rws))(26))
                            End If
                            Select Case res
                                Case Is < corte1
                                    data2(auxctd + dt.Rows.IndexOf(rws))(29) = nivel1
                                Case Is < corte2
                                    data2(auxctd + dt.Rows.IndexOf(rws))(29) = nivel2
                                Case Else
                                    If nivs = 3 Or prueba.Tipo = "SIMCE" Then
                                        data2(auxctd + dt.Rows.IndexOf(rws))(29) = nivel3
                                        Exit Select
                                    End If

                                    If res < corte3 Then
                                        data2(auxctd + dt.Rows.IndexOf(rws))(29) = nivel3
                                    Else
                                        data2(auxctd + dt.Rows.IndexOf(rws))(29) = nivel4
                                    End If
                            End Select
                            data2(auxctd + dt.Rows.IndexOf(rws))(data2.Columns.Count - 1) = CInt(rws(2))
                        Else
                            ' Removes the student's data2 row using the same forward search by id.
                            Do Until CInt(data2(auxctd)(data2.Columns.Count - 1)) = CInt(rws(2))
                                auxctd += 1
                            Loop

                            data2.Rows.RemoveAt(auxctd)
                        End If
                    End If

                    If check = 1 Then
                        ' Subtracting 6 maps positions 6–11 onto the same column groups 1–24 used
                        ' in data.
                        data2(auxctd + dt.Rows.IndexOf(rws))(4 * (esh.Rows.IndexOf(rwes) - 6) + 1) = CInt(totesh(0)(0))
                        data2(auxctd + dt.Rows.IndexOf(rws))(4 * (esh.Rows.IndexOf(rwes) - 6) + 2) = CInt(totesh(0)(1))
                        data2(auxctd + dt.Rows.IndexOf(rws))(4 * (esh.Rows.IndexOf(rwes) - 6) + 3) = CInt(totesh(0)(2))
                        data2(auxctd + dt.Rows.IndexOf(rws))(4 * (esh.Rows.IndexOf(rwes) - 6) + 4) = CInt(totesh(0)(3))
                    End If
                Else
                    ' Axes beyond the twelfth cannot be shown. Exit For leaves only the student
                    ' loop, so this message appears once for each extra axis row, and the outer
                    ' loop then moves on.
                    MsgBox("El límite de 12 ejes temáticos y/o habilidades evaluadas fue superado. A nivel de reporte sólo serán visualizados los 12 primeros ejes temáticos y/o habilidades", MsgBoxStyle.Information, "Límite alcanzado")
                    Exit For
                End If
            Next
        Next
    End Sub

End Class
