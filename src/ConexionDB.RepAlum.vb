' Fills a report grid with one student's per-item answer counts, percentage and achievement label.
' It also bins a course's scores into fixed ranges for a histogram, reads two SIMCE cut values per
' ensayo, and writes grid-chosen level ids back to RelAlumCur. Every database method reuses the
' shared cn, cmd and da objects and resets the connection string, command text and parameters
' before each use, so calls must not overlap. repAlum depends on the grid's row colours being set
' beforehand and calls GetNivelesSIMCE for SIMCE cuts; the other methods stand alone. Errors are
' shown in a message box rather than thrown, and each method then returns a fallback value or
' stops.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Walks the grid from top to bottom. Grey rows are section headers whose caption sets the
    ''' category for the rows below them, so row order matters. Every other row gets three values
    ''' from Funciones.DistResp in columns 2 to 4, a zero in column 5, the share of the first value
    ''' in column 7, and a level label in column 8. That label comes from NNivSimce for SIMCE, or
    ''' otherwise from NNiveCurr according to the NivC cut count. PSU rows get no label.
    ''' </summary>
    Public Shared Sub repAlum(ByVal NivC As Integer, ByVal NivCurr As DataTable, ByVal NNiveCurr As DataTable, ByVal NNivSimce As DataTable, ByVal rutacn As String, ByVal prueba As Estructuras.Prueba, ByVal dgv As DataGridView, ByVal respuesta As String, ByVal forma As Integer, ByVal idalumno As Long, Optional ByVal rutaLocal As String = "")

        Dim tipe As String = ""

        For Each row As DataGridViewRow In dgv.Rows

            Dim celli As Color = row.DefaultCellStyle.BackColor

            ' Header captions map "Ejes" to Eje, "Objetivos Aprendizaje" to OAE, and anything else
            ' to Habilidad. tipe keeps that value until the next grey row, and it is "" for rows
            ' above the first header.
            If celli = Color.Gray Then
                If row.Cells(1).Value.ToString = "Ejes" Then
                    tipe = "Eje"
                ElseIf row.Cells(1).Value.ToString = "Objetivos Aprendizaje" Then
                    tipe = "OAE"
                Else
                    tipe = "Habilidad"
                End If
            Else

                Dim pautacurso() As DataTable

                ' LightGray rows query the answer key for the item id in column 0 at the header's
                ' own level. White rows use the finer level paired with it (Eje→Area,
                ' OAE→Indicador, Habilidad→OAH), and rows of any other colour use the whole test's
                ' key.
                If celli = Color.LightGray Then
                    pautacurso = prueba.loadPauta(rutacn, CInt(row.Cells(0).Value), tipe)
                ElseIf celli = Color.White Then
                    If tipe = "Eje" Then
                        pautacurso = prueba.loadPauta(rutacn, CInt(row.Cells(0).Value), "Area")
                    ElseIf tipe = "OAE" Then
                        pautacurso = prueba.loadPauta(rutacn, CInt(row.Cells(0).Value), "Indicador")
                    Else
                        pautacurso = prueba.loadPauta(rutacn, CInt(row.Cells(0).Value), "OAH")
                    End If
                Else
                    pautacurso = prueba.loadPauta(rutacn)
                End If

                Dim correc() As DataTable = Funciones.Correctas(pautacurso)
                Dim Opcional As DataTable

                ' A non-empty rutaLocal takes the student's scores from the local store via
                ' PtjeAbtasTodas and PruebaEnCliente; otherwise they come from the server
                ' connection through the prueba object. In both branches loadInfoAbtas reads from
                ' rutacn.
                If rutaLocal <> "" Then
                    Opcional = Funciones.DistResp(correc, forma, respuesta, pautacurso, PtjeAbtasTodas(rutaLocal, idalumno, PruebaEnCliente(prueba.Id, prueba.Tipo, rutaLocal), prueba.Tipo, prueba.prega), prueba.loadInfoAbtas(rutacn, False))
                Else
                    Opcional = Funciones.DistResp(correc, forma, respuesta, pautacurso, prueba.PtjeAbtasTodas(rutacn, idalumno), prueba.loadInfoAbtas(rutacn, False))

                End If

                row.Cells(2).Value = CDec(Opcional(0)(0))
                row.Cells(3).Value = CDec(Opcional(0)(1))
                row.Cells(4).Value = CDec(Opcional(0)(2))
                row.Cells(5).Value = 0
                ' Percentage of the first count over the sum of all three, rounded to one decimal
                ' with halves away from zero: counts 2, 1, 0 give 200/3 = 66.666… → 66.7. The sum
                ' must be non-zero, since Decimal division by zero throws.
                row.Cells(7).Value = Decimal.Round(100 * CDec(Opcional(0)(0)) / (CDec(Opcional(0)(0)) + CDec(Opcional(0)(1)) + CDec(Opcional(0)(2))), 1, MidpointRounding.AwayFromZero)

                Select Case prueba.Tipo

                    Case "PSU"

                    Case "SIMCE"

                        Dim Niv As Integer
                        Dim Corte As DataTable = New DataTable
                        ' ResSIMCE turns the percentage into a value that is compared with C1 and
                        ' C2 of EnsayosSIMCE, with prueba.Asig passed as the ensayo id.
                        ' Comparisons are strict, so a value equal to C1 falls into the second
                        ' label.
                        Niv = Funciones.ResSIMCE(CDec(row.Cells(7).Value))
                        Corte = GetNivelesSIMCE(rutacn, prueba.Asig)
                        If Niv < CInt(Corte(0)(0)) Then
                            row.Cells(8).Value = NNivSimce(0)(0)
                        ElseIf Niv < CInt(Corte(0)(1)) Then
                            row.Cells(8).Value = NNivSimce(0)(1)
                        Else
                            row.Cells(8).Value = NNivSimce(0)(2)
                        End If

                    Case Else

                        ' The cuts in NivCurr go through CInt before comparing, so a fractional
                        ' cut is rounded to an integer. With NivC = 3 and cuts 50 and 75, both
                        ' 50.0 and 74.9 get the second label, and 75.0 gets the third. Values of
                        ' NivC other than 3 or 4 leave column 8 unchanged.
                        If NivC = 3 Then
                            If CDec(row.Cells(7).Value) < CInt(NivCurr(0)(0)) Then
                                row.Cells(8).Value = NNiveCurr(0)(0)
                            ElseIf CDec(row.Cells(7).Value) < CInt(NivCurr(0)(1)) Then
                                row.Cells(8).Value = NNiveCurr(0)(1)
                            Else
                                row.Cells(8).Value = NNiveCurr(0)(2)
                            End If
                        ElseIf NivC = 4 Then
                            If CDec(row.Cells(7).Value) < CInt(NivCurr(0)(0)) Then
                                row.Cells(8).Value = NNiveCurr(0)(0)
                            ElseIf CDec(row.Cells(7).Value) < CInt(NivCurr(0)(1)) Then
                                row.Cells(8).Value = NNiveCurr(0)(1)
                            ElseIf CDec(row.Cells(7).Value) < CInt(NivCurr(0)(2)) Then
                                row.Cells(8).Value = NNiveCurr(0)(2)
                            Else
                                row.Cells(8).Value = NNiveCurr(0)(3)
                            End If
                        End If



                End Select

            End If

        Next


    End Sub

    ''' <summary>
    ''' Returns the C1 and C2 cut columns for the given ensayo id; DataAdapter.Fill opens and closes
    ''' the connection itself. On failure it shows a message and returns Nothing, so callers that
    ''' index the result must expect that.
    ''' </summary>
    Public Shared Function GetNivelesSIMCE(ByVal rutacn As String, ByVal idensayo As Integer) As DataTable

        Dim dta As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT C1,C2 From EnsayosSIMCE WHERE IdEnsayo = @idensayo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idensayo", idensayo)
        da.SelectCommand = cmd
        Try
            da.Fill(dta)
            GetNivelesSIMCE = dta
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            GetNivelesSIMCE = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a histogram table for a chart, with one row per fixed score range holding its label,
    ''' count, lower bound and upper bound. The query picks the score column by test type, and the
    ''' name of that returned column (Nota, P or PS) then decides which bins are built. DISTINCT
    ''' keeps one row per student and score pair even if the join repeats a student.
    ''' </summary>
    Public Shared Function getDataGrafCurso(ByVal rutacn As String, ByVal curso As Integer, ByVal prueba As Integer, ByVal tipo As String) As DataTable

        Dim nData As New DataTable()
        nData.Columns.Add("Rango", GetType(String))       ' Columna para el rango, por ejemplo "0-1", "1-2", etc.
        nData.Columns.Add("Total", GetType(Integer))     ' Columna para el total de registros en el rango
        nData.Columns.Add("MinRango", GetType(Integer))  ' Columna para el valor mínimo del rango
        nData.Columns.Add("MaxRango", GetType(Integer))  ' Columna para el valor maximo del rango

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Select Case tipo

            Case "PSU"
                cmd.CommandText = "SELECT DISTINCT R.IdAlumno, R.PS FROM ResultadosPSU R INNER JOIN RelAlumCur AC ON R.IdAlumno = AC.IdAlumno WHERE AC.IdCurso = @curso AND R.IdPrueba = @prueba"
            Case "PTU"
                cmd.CommandText = "SELECT DISTINCT R.IdAlumno, R.PS FROM ResultadosPTU R INNER JOIN RelAlumCur AC ON R.IdAlumno = AC.IdAlumno WHERE AC.IdCurso = @curso AND R.IdPrueba = @prueba"
            Case "SIMCE"
                cmd.CommandText = "SELECT DISTINCT R.IdAlumno, R.P FROM ResultadosSIMCE R INNER JOIN RelAlumCur AC ON R.IdAlumno = AC.IdAlumno WHERE AC.IdCurso = @curso AND R.IdPrueba = @prueba"
            Case Else
                ' Other test types read from a table named Resultados plus the type. Backticks in
                ' the type are doubled so the name stays inside a single quoted MySQL identifier.
                cmd.CommandText = "SELECT DISTINCT R.IdAlumno, R.Nota FROM `Resultados" & tipo.Replace("`", "``") & "` R INNER JOIN RelAlumCur AC ON R.IdAlumno = AC.IdAlumno WHERE AC.IdCurso = @curso AND R.IdPrueba = @prueba"
        End Select

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)
        cmd.Parameters.AddWithValue("@prueba", prueba)
        da.SelectCommand = cmd
        Dim dta As New DataTable

        Try
            da.Fill(dta)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los datos del curso correspondiente en la prueba analizada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' On a failed query the caller gets the four columns with no rows.
            Return nData
        End Try

        ' Bins are added before counting, so a query with no rows still yields all bins with a
        ' Total of zero.
        Select Case dta.Columns(1).ColumnName

            Case "Nota"

                For i = 1 To 6
                    ' Crear nuevos rangos en el DataTable de salida
                    nData.Rows.Add(i.ToString & "-" & (i + 1).ToString, 0, i, (i + 1))
                Next

                ' Each grade goes to the first bin whose upper bound exceeds it. Grades below 2,
                ' including any under 1, land in "1-2", and grades of 6 or more, including any
                ' above 7, land in "6-7". A grade of 4.0 goes to "4-5".
                For i = 0 To dta.Rows.Count - 1

                    Dim notAc As Decimal = CDec(dta(i)(1))

                    If notAc < 2 Then
                        nData.Rows(0)(1) = CInt(nData.Rows(0)(1)) + 1
                    ElseIf notAc < 3 Then
                        nData.Rows(1)(1) = CInt(nData.Rows(1)(1)) + 1
                    ElseIf notAc < 4 Then
                        nData.Rows(2)(1) = CInt(nData.Rows(2)(1)) + 1
                    ElseIf notAc < 5 Then
                        nData.Rows(3)(1) = CInt(nData.Rows(3)(1)) + 1
                    ElseIf notAc < 6 Then
                        nData.Rows(4)(1) = CInt(nData.Rows(4)(1)) + 1
                    Else
                        nData.Rows(5)(1) = CInt(nData.Rows(5)(1)) + 1
                    End If
                Next

            Case "P"

                ' Six bins of width 40 starting at 135, from 135-175 up to 335-375.
                For i = 1 To 6
                    ' Crear nuevos rangos en el DataTable de salida
                    nData.Rows.Add(CStr((135 + (40 * (i - 1)))) & "-" & CStr((135 + (40 * i))), 0, (135 + (40 * (i - 1))), (135 + (40 * i)))
                Next

                ' Cuts are at 175, 215, 255, 295 and 335. A score of 260 fails the first three
                ' tests and lands in "255-295", and anything from 335 up counts in the last bin.
                For i = 0 To dta.Rows.Count - 1

                    Dim puntAc As Decimal = CDec(dta(i)(1))

                    If puntAc < 175 Then
                        nData.Rows(0)(1) = CInt(nData.Rows(0)(1)) + 1
                    ElseIf puntAc < 215 Then
                        nData.Rows(1)(1) = CInt(nData.Rows(1)(1)) + 1
                    ElseIf puntAc < 255 Then
                        nData.Rows(2)(1) = CInt(nData.Rows(2)(1)) + 1
                    ElseIf puntAc < 295 Then
                        nData.Rows(3)(1) = CInt(nData.Rows(3)(1)) + 1
                    ElseIf puntAc < 335 Then
                        nData.Rows(4)(1) = CInt(nData.Rows(4)(1)) + 1
                    Else
                        nData.Rows(5)(1) = CInt(nData.Rows(5)(1)) + 1
                    End If
                Next


            Case "PS"

                ' The PS column is returned only for PSU and PTU, which use different scales.
                Select Case tipo
                    Case "PSU"
                        ' PSU uses seven bins of width 100, from 150-250 to 750-850. Scores under
                        ' 250 go to the first bin and scores of 750 or more go to the last.
                        For i = 1 To 7
                            ' Crear nuevos rangos en el DataTable de salida
                            nData.Rows.Add(CStr((150 + (100 * (i - 1)))) & "-" & CStr((150 + (100 * i))), 0, (150 + (100 * (i - 1))), (150 + (100 * i)))
                        Next

                        For i = 0 To dta.Rows.Count - 1

                            Dim puntAc As Decimal = CDec(dta(i)(1))

                            If puntAc < 250 Then
                                nData.Rows(0)(1) = CInt(nData.Rows(0)(1)) + 1
                            ElseIf puntAc < 350 Then
                                nData.Rows(1)(1) = CInt(nData.Rows(1)(1)) + 1
                            ElseIf puntAc < 450 Then
                                nData.Rows(2)(1) = CInt(nData.Rows(2)(1)) + 1
                            ElseIf puntAc < 550 Then
                                nData.Rows(3)(1) = CInt(nData.Rows(3)(1)) + 1
                            ElseIf puntAc < 650 Then
                                nData.Rows(4)(1) = CInt(nData.Rows(4)(1)) + 1
                            ElseIf puntAc < 750 Then
                                nData.Rows(5)(1) = CInt(nData.Rows(5)(1)) + 1
                            Else
                                nData.Rows(6)(1) = CInt(nData.Rows(6)(1)) + 1
                            End If
                        Next

                    Case "PTU"

                        ' PTU uses nine bins of width 100, from 100-200 to 900-1000, with cuts at
                        ' 200 through 900.
                        For i = 1 To 9
                            ' Crear nuevos rangos en el DataTable de salida
                            nData.Rows.Add(CStr((100 + (100 * (i - 1)))) & "-" & CStr((100 + (100 * i))), 0, (100 + (100 * (i - 1))), (100 + (100 * i)))
                        Next

                        For i = 0 To dta.Rows.Count - 1

                            Dim puntAc As Decimal = CDec(dta(i)(1))

                            If puntAc < 200 Then
                                nData.Rows(0)(1) = CInt(nData.Rows(0)(1)) + 1
                            ElseIf puntAc < 300 Then
                                nData.Rows(1)(1) = CInt(nData.Rows(1)(1)) + 1
                            ElseIf puntAc < 400 Then
                                nData.Rows(2)(1) = CInt(nData.Rows(2)(1)) + 1
                            ElseIf puntAc < 500 Then
                                nData.Rows(3)(1) = CInt(nData.Rows(3)(1)) + 1
                            ElseIf puntAc < 600 Then
                                nData.Rows(4)(1) = CInt(nData.Rows(4)(1)) + 1
                            ElseIf puntAc < 700 Then
                                nData.Rows(5)(1) = CInt(nData.Rows(5)(1)) + 1
                            ElseIf puntAc < 800 Then
                                nData.Rows(6)(1) = CInt(nData.Rows(6)(1)) + 1
                            ElseIf puntAc < 900 Then
                                nData.Rows(7)(1) = CInt(nData.Rows(7)(1)) + 1
                            Else
                                nData.Rows(8)(1) = CInt(nData.Rows(8)(1)) + 1
                            End If
                        Next
                End Select

            ' An unrecognised score column returns the columns with no rows.
            Case Else
                Return nData

        End Select

        Return nData

    End Function

    ''' <summary>
    ''' Runs the same query as GetNivelesSIMCE, but on failure it shows a message and returns the
    ''' table as it stands instead of Nothing. Callers therefore always get a non-null DataTable,
    ''' possibly with no rows.
    ''' </summary>
    Public Shared Function getCorteSIMCE(ByVal rutacn As String, ByVal ensayo As Integer) As DataTable

        Dim dta As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT C1, C2 FROM EnsayosSIMCE WHERE IdEnsayo = @ensayo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        da.SelectCommand = cmd

        Try
            da.Fill(dta)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los puntajes de corte del ensayo asociado a la prueba analizada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dta

    End Function

    ''' <summary>
    ''' Writes each grid row's level id (column 6) for the student id in column 5 within relation
    ''' rel. Each row gets its own UPDATE, with the connection opened and closed around it. On the
    ''' first failure it shows a message and exits, so rows already processed stay updated and later
    ''' rows are skipped.
    ''' </summary>
    Public Shared Sub updateClasRec(ByVal rutacn As String, ByVal dgv As DataGridView, ByVal rel As Integer)

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The command text is set once outside the loop, and only the parameters are rebuilt for
        ' each row.
        cmd.CommandText = "UPDATE RelAlumCur SET IdNivel = @nivel WHERE IdAlumno = @alumno AND IdRel = @rel"
        For Each row As DataGridViewRow In dgv.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nivel", row.Cells(6).Value)
            cmd.Parameters.AddWithValue("@alumno", row.Cells(5).Value)
            cmd.Parameters.AddWithValue("@rel", rel)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar los niveles de los alumnos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

    End Sub

End Class
