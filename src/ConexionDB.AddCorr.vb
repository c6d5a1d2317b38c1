' Records one student's corrected answer sheet for a test, either inserting a new result row or,
' after asking the user, updating the stored one. A first query reads the stored correction date
' for the test and student, and that outcome decides INSERT or UPDATE for every later statement.
' "Base" tests save only the raw answers and the date. Every other type computes counts, score,
' grade and scale values through Funciones, writes them to the Resultados table named after the
' type, then writes one DetalleAlumno row per eje, subeje and habilidad, and may finally call
' updateClasCorr. One connection and one command are reused, opened and closed around each
' statement, and any error is shown in a message box and ends the routine.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

#Region "Resultados"

    '***********************AGREGAR Y EDITAR RESULTADOS************************
    'Esta función es llamada cuando un alumno contesta los cuadernillos, agrega
    'o actualiza (dependiendo de si ya posee una corrección) la información de
    'la corrección
    Public Shared Sub addCorr(ByVal rutacn As String, ByVal rut As String, ByVal forma As Integer, ByVal resp As String, _
                             ByVal prueba As Estructuras.Prueba, ByVal correctas() As DataTable, ByVal matriz() As DataTable, _
                             ByVal c1 As Decimal, ByVal c2 As Decimal, ByVal fecha As Date, ByVal conv As DataTable, _
                             ByVal cors(,)() As DataTable, ByVal ejes As DataTable, ByVal subejes As DataTable, ByVal habs As DataTable)
        Dim cn As New MySql.Data.MySqlClient.MySqlConnection 'conexion con la base de datos('create connection to the database)
        Dim comm As New MySql.Data.MySqlClient.MySqlCommand 'comando para transacciones con la base de datos('command to do transaction with the database)
        Dim adp As New MySql.Data.MySqlClient.MySqlDataAdapter 'adaptador de datos desde o hacia la base de datos('create adapter that bring or send from the database')
        Dim fecha_anterior As Date 'validacion de correccion duplicada('correction validation')

        ' The same connection and command serve every statement below, so the timeout set on comm
        ' applies to each query and each write the routine runs.
        cn.ConnectionString = rutacn
        comm.Connection = cn
        comm.CommandTimeout = 999999

        ' Today is only a starting value; a failed lookup below is reported and ends the routine. When no row exists, ExecuteScalar
        ' returns Nothing and the Date takes its default value, which the later "<> Nothing" tests
        ' read as no earlier correction.
        fecha_anterior = Today
        'Se obtiene el Id del estudiante('Student Id is obtained')
        Dim IdAlumno As Integer = getIdAlumno(rutacn, rut, 0)

        'Se calcula el puntaje y la nota del estudiante
        'Calculate the score and the student nota('nota = grade')
        Dim pc As Decimal = Funciones.Puntaje(matriz, correctas, forma, resp, 0, prueba.PtjeAbtas(rutacn, IdAlumno))
        ' pc passes 0 as the fifth argument of Puntaje, while the score behind rend further down
        ' passes prueba.desc there. ResPSU turns pc into a one-row table through conv: column 0
        ' later feeds @ps and the PSU "Puntaje" line, and column 1 feeds @p for every type except
        ' SIMCE. It is computed before the type is checked, so Base tests compute it too without
        ' using it.
        Dim SIMCE As DataTable = Funciones.ResPSU(pc, conv)
        'La validación si el alumno posee una corrección para esta prueba
        'determina si las consultas SQL llevan INSERT INTO o UPDATE
        'Si no posee una corrección, el comando SQL será INSERT
        'Si posee una corrección, el comando SQL será UPDATE.
        '*******************************************************************
        '*******************************************************************
        'The validation if the student already has a correction define if an SQL
        'command going to be INSERT or UPDATE.
        'If the student don't have a correction already, the command used will be INSERT.
        'If the student already has a correction, the command user will be UPDATE.
        comm.CommandText = "SELECT Fecha FROM Resultados" & prueba.Tipo & " WHERE IdPrueba = @prueba AND IdAlumno = @alumno"
        ' comm is shared by every statement, so its parameter collection is emptied before each
        ' new set of names is added.
        comm.Parameters.Clear()
        comm.Parameters.AddWithValue("@prueba", prueba.Id)
        comm.Parameters.AddWithValue("@alumno", IdAlumno)
        ' Only the lookup is guarded here. If it fails, fecha_anterior cannot tell INSERT from
        ' UPDATE, so the routine stops before writing anything.
        Try
            cn.Open()
            'Se obtiene la fecha de correcciones anteriores('Retrieve past corrections dates')
            fecha_anterior = comm.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al guardar las correcciones. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        '***************************************
        '****************basal********************
        If prueba.Tipo = "Base" Then
            ' The outer Try catches failures while the duplicate prompt is built, such as reading
            ' datos(0) when the join returns no row. The inner Try covers only the write. Base
            ' tests store only Respuesta and Fecha, and they skip the detail rows and
            ' updateClasCorr.
            Try
                If fecha_anterior <> Nothing Then 'SI YA CUENTA CON UNA CORRECCION
                    ' The join with Alumnos supplies the name and Rut shown in the prompt beside
                    ' the stored answers, so the user can compare the old and new answers before
                    ' overwriting.
                    comm.CommandText = "SELECT A.Nombre, A.Rut, R.Fecha, R.Respuesta FROM ResultadosBase R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND R.IdAlumno = @alumno"
                    comm.Parameters.Clear()
                    comm.Parameters.AddWithValue("@prueba", prueba.Id)
                    comm.Parameters.AddWithValue("@alumno", IdAlumno)
                    adp.SelectCommand = comm
                    Dim datos As New DataTable
                    adp.Fill(datos)
                    ' The Rut is shown with a hyphen before its last character, so a stored
                    ' 12345678K appears as 12345678-K. An empty Rut makes Substring throw, and
                    ' that lands in the outer Catch.
                    Dim mensaje As String = "El alumno " & datos(0)(0).ToString & ", Rut " & datos(0)(1).ToString.Substring(0, datos(0)(1).ToString.Length - 1) & "-" & CStr(datos(0)(1).ToString.Last) & _
                                " ya cuenta con una corrección para esta prueba:"
                    mensaje &= vbLf & "Respuestas:" & vbTab & datos(0)(3).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & resp.ToString
                    mensaje &= vbLf & vbLf & "Fecha:" & vbTab & vbTab & CDate(datos(0)(2)).ToShortDateString & " " & vbTab & "----->" & vbTab & " " & fecha.ToShortDateString
                    mensaje &= vbLf & vbLf & "¿Desea reemplazar la corrección existente con esta nueva corrección?"
                    ' Answering No leaves the stored correction as it is and ends the routine with
                    ' nothing written.
                    If MsgBox(mensaje, MsgBoxStyle.YesNo, "Duplicado") = MsgBoxResult.Yes Then
                        comm.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET Respuesta = @resp, Fecha = @fecha WHERE IdPrueba = @id AND IdAlumno = @idal"
                    Else
                        Exit Sub
                    End If
                Else
                    comm.CommandText = "INSERT INTO Resultados" & prueba.Tipo & "(IdPrueba, IdAlumno, Respuesta, Fecha) VALUES (@id, @idal, @resp, @fecha)"
                End If

                ' The write uses @id and @idal instead of the lookup's @prueba and @alumno, so the
                ' collection is rebuilt for the chosen INSERT or UPDATE.
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@id", prueba.Id)
                comm.Parameters.AddWithValue("@idal", IdAlumno)
                comm.Parameters.AddWithValue("@resp", resp)
                comm.Parameters.AddWithValue("@fecha", fecha)

                Try
                    cn.Open()
                    comm.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al guardar las correcciones. Error 1: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            Catch ex As Exception
                ' Reached for errors before the write, such as an empty result or Rut. Nothing
                ' follows the Base branch, so the Sub then ends.
                MsgBox("Se produjo un error al guardar las correcciones. Error 2: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
            '****************************************

        Else 'iff prueba.Tipo <> base

            'Se calculan los resultados de la prueba para el estudiante
            'Calculate test results
            Dim res As DataTable = Funciones.DistResp(correctas, forma, resp, matriz, prueba.PtjeAbtasTodas(rutacn, IdAlumno), prueba.loadInfoAbtas(rutacn, False))
            ' rend relates the score (this time computed with prueba.desc) to the maximum that
            ' PuntajeTotal gives for the same matriz and correctas. Nota maps rend to a grade
            ' using p4, p7 and notamin, and ResSIMCE maps it to psu, which is stored only for
            ' SIMCE tests.
            Dim rend As Decimal = Funciones.Rendimiento(Funciones.Puntaje(matriz, correctas, forma, resp, prueba.desc, prueba.PtjeAbtas(rutacn, IdAlumno)), Funciones.PuntajeTotal(matriz, correctas, prueba.PtjeAbtas(rutacn)))
            Dim notaFinal As Decimal = Funciones.Nota(rend, prueba.p4, prueba.p7, CInt(prueba.notamin))
            Dim psu As Integer = Funciones.ResSIMCE(rend)

            ' These seven types share one column layout without PC, PS or P. SIMCE adds P, and
            ' every other type takes the final Else with PC, PS and P. In all three branches the
            ' Try only picks the statement text; the values are bound after End If.
            If prueba.Tipo = "TP" Or prueba.Tipo = "Curr" Or prueba.Tipo = "Universitario" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Or prueba.Tipo = "Test" Then
                Try
                    If fecha_anterior <> Nothing Then 'SI YA CUENTA CON UNA CORRECCION
                        ' Column order matters here: the prompt reads datos(0)(3) to (5) as B, M
                        ' and O, skips PPon at index 6, and shows Nota at 7 and Fecha at 8.
                        comm.CommandText = "SELECT A.Nombre, A.Rut, R.Forma, R.B, R.M, R.O, R.PPon, R.Nota, R.Fecha FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND R.IdAlumno = @alumno"
                        comm.Parameters.Clear()
                        comm.Parameters.AddWithValue("@prueba", prueba.Id)
                        comm.Parameters.AddWithValue("@alumno", IdAlumno)
                        adp.SelectCommand = comm
                        Dim datos As New DataTable
                        adp.Fill(datos)
                        Dim mensaje As String = "El alumno " & datos(0)(0).ToString & ", Rut " & datos(0)(1).ToString.Substring(0, datos(0)(1).ToString.Length - 1) & "-" & CStr(datos(0)(1).ToString.Last) & _
                                    " ya cuenta con una corrección para esta prueba:"
                        mensaje &= vbLf & vbLf & "Forma:" & vbTab & vbTab & datos(0)(2).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & forma.ToString
                        ' New counts come from row 0 of res: column 0 is good, 1 wrong and 2
                        ' omitted, matching how they are bound to @b, @m and @o below.
                        mensaje &= vbLf & vbLf & "Buenas:" & vbTab & vbTab & datos(0)(3).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(0).ToString
                        mensaje &= vbLf & "Malas:" & vbTab & vbTab & datos(0)(4).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(1).ToString
                        mensaje &= vbLf & "Omitidas:" & vbTab & vbTab & datos(0)(5).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(2).ToString
                        mensaje &= vbLf & vbLf & "Nota:" & vbTab & vbTab & datos(0)(7).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & notaFinal.ToString
                        mensaje &= vbLf & vbLf & "Fecha:" & vbTab & vbTab & CDate(datos(0)(8)).ToShortDateString & " " & vbTab & "----->" & vbTab & " " & fecha.ToShortDateString
                        mensaje &= vbLf & vbLf & "¿Desea reemplazar la corrección existente con esta nueva corrección?"
                        If MsgBox(mensaje, MsgBoxStyle.YesNo, "Duplicado") = MsgBoxResult.Yes Then
                            ' The UPDATE keeps IdPrueba and IdAlumno as the key and rewrites every
                            ' computed column, including PCer and PAb, which the prompt does not
                            ' show.
                            comm.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET Forma = @forma, Respuesta = @resp, B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota, Fecha = @fecha WHERE IdPrueba = @id AND IdAlumno = @idal"
                        Else
                            Exit Sub
                        End If
                    Else
                        comm.CommandText = "INSERT INTO Resultados" & prueba.Tipo & "(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, PPon, PCer, PAb, Nota, Fecha) VALUES (@id, @idal, @forma, @resp, @b, @m, @o, @PPon, @PCer, @PAb, @nota, @fecha)"
                    End If

                Catch ex As Exception
                    ' This Catch covers only the prompt step. No write has happened yet, so the
                    ' stored correction stays as it was.
                    MsgBox("Se produjo un error al guardar las correcciones. Error 2: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            ElseIf prueba.Tipo = "SIMCE" Then
                Try
                    If fecha_anterior <> Nothing Then 'SI YA CUENTA CON UNA CORRECCION
                        ' SIMCE also selects P, which moves Fecha to index 9, and the prompt adds
                        ' a Puntaje line comparing the stored P with psu.
                        comm.CommandText = "SELECT A.Nombre, A.Rut, R.Forma, R.B, R.M, R.O, R.PPon, R.Nota, R.P, R.Fecha FROM ResultadosSIMCE R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND R.IdAlumno = @alumno"
                        comm.Parameters.Clear()
                        comm.Parameters.AddWithValue("@prueba", prueba.Id)
                        comm.Parameters.AddWithValue("@alumno", IdAlumno)
                        adp.SelectCommand = comm
                        Dim datos As New DataTable
                        adp.Fill(datos)
                        Dim mensaje As String = "El alumno " & datos(0)(0).ToString & ", Rut " & datos(0)(1).ToString.Substring(0, datos(0)(1).ToString.Length - 1) & "-" & CStr(datos(0)(1).ToString.Last) & _
                                    " ya cuenta con una corrección para esta prueba:"
                        mensaje &= vbLf & vbLf & "Forma:" & vbTab & vbTab & datos(0)(2).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & forma.ToString
                        mensaje &= vbLf & vbLf & "Buenas:" & vbTab & vbTab & datos(0)(3).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(0).ToString
                        mensaje &= vbLf & "Malas:" & vbTab & vbTab & datos(0)(4).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(1).ToString
                        mensaje &= vbLf & "Omitidas:" & vbTab & vbTab & datos(0)(5).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(2).ToString
                        mensaje &= vbLf & vbLf & "Nota:" & vbTab & vbTab & datos(0)(7).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & notaFinal.ToString
                        mensaje &= vbLf & "Puntaje:" & vbTab & datos(0)(8).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & psu.ToString
                        mensaje &= vbLf & vbLf & "Fecha:" & vbTab & vbTab & CDate(datos(0)(9)).ToShortDateString & " " & vbTab & "----->" & vbTab & " " & fecha.ToShortDateString
                        mensaje &= vbLf & vbLf & "¿Desea reemplazar la corrección existente con esta nueva corrección?"
                        ' Only the SIMCE layout writes P from psu. The other layouts that have P
                        ' take it from the ResPSU table instead.
                        If MsgBox(mensaje, MsgBoxStyle.YesNo, "Duplicado") = MsgBoxResult.Yes Then
                            comm.CommandText = "UPDATE Resultados" & prueba.Tipo & " SET Forma = @forma, Respuesta = @resp, B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota, P = @p, Fecha = @fecha WHERE IdPrueba = @id AND IdAlumno = @idal"
                        Else
                            Exit Sub
                        End If
                    Else
                        comm.CommandText = "INSERT INTO Resultados" & prueba.Tipo & "(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, PPon, PCer, PAb, Nota, P, Fecha) VALUES (@id, @idal, @forma, @resp, @b, @m, @o, @PPon, @PCer, @PAb, @nota, @p, @fecha)"
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al guardar las correcciones. Error 2: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
                '****************************************************************************
            Else 'iff prueba.Tipo = "PSU"

                '**********************************
                '************PSU*******************
                Try
                    ' Any Tipo other than Base, SIMCE and the seven listed above lands here. This
                    ' select has no PPon, so Nota sits at index 6, PS at 7 and Fecha at 8.
                    If fecha_anterior <> Nothing Then 'SI YA CUENTA CON UNA CORRECCION

                        comm.CommandText = "SELECT A.Nombre, A.Rut, R.Forma, R.B, R.M, R.O, R.Nota, R.PS, R.Fecha FROM Resultados" & prueba.Tipo & " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE R.IdPrueba = @prueba AND R.IdAlumno = @alumno"
                        comm.Parameters.Clear()
                        comm.Parameters.AddWithValue("@prueba", prueba.Id)
                        comm.Parameters.AddWithValue("@alumno", IdAlumno)
                        adp.SelectCommand = comm
                        Dim datos As New DataTable
                        adp.Fill(datos)
                        Dim mensaje As String = "El alumno " & datos(0)(0).ToString & ", Rut " & datos(0)(1).ToString.Substring(0, datos(0)(1).ToString.Length - 1) & "-" & CStr(datos(0)(1).ToString.Last) & _
                                    " ya cuenta con una corrección para esta prueba:"
                        mensaje &= vbLf & vbLf & "Forma:" & vbTab & vbTab & datos(0)(2).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & forma.ToString
                        mensaje &= vbLf & vbLf & "Buenas:" & vbTab & vbTab & datos(0)(3).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(0).ToString
                        mensaje &= vbLf & "Malas:" & vbTab & vbTab & datos(0)(4).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(1).ToString
                        mensaje &= vbLf & "Omitidas:" & vbTab & vbTab & datos(0)(5).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & res(0)(2).ToString
                        mensaje &= vbLf & vbLf & "Nota:" & vbTab & vbTab & datos(0)(6).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & notaFinal.ToString
                        ' The new Puntaje shown is column 0 of the ResPSU table, the same value
                        ' bound to @ps.
                        mensaje &= vbLf & "Puntaje:" & vbTab & vbTab & datos(0)(7).ToString & " " & vbTab & vbTab & "----->" & vbTab & " " & SIMCE(0)(0).ToString
                        mensaje &= vbLf & vbLf & "Fecha:" & vbTab & vbTab & CDate(datos(0)(8)).ToShortDateString & " " & vbTab & "----->" & vbTab & " " & fecha.ToShortDateString
                        mensaje &= vbLf & vbLf & "¿Desea reemplazar la corrección existente con esta nueva corrección?"
                        If MsgBox(mensaje, MsgBoxStyle.YesNo, "Duplicado") = MsgBoxResult.Yes Then
                            ' Only this layout writes PC, PS and P together, with PC taking the
                            ' score pc computed with 0 as its fifth argument.
                            comm.CommandText = "UPDATE Resultados" & prueba.Tipo & " " & _
                                "SET Forma = @forma, Respuesta = @resp, B = @b, M = @m, O = @o, PPon = @PPon, PCer = @PCer, PAb = @PAb, Nota = @nota, PC = @pc, PS = @ps, P = @p, Fecha = @fecha WHERE IdPrueba = @id AND IdAlumno = @idal"
                        Else
                            Exit Sub
                        End If
                    Else
                        comm.CommandText = "INSERT INTO Resultados" & prueba.Tipo & "(IdPrueba, IdAlumno, Forma, Respuesta, B, M, O, PPon, PCer, PAb, Nota, PC, PS, P, Fecha) VALUES (@id, @idal, @forma, @resp, @b, @m, @o, @PPon, @PCer, @PAb, @nota, @pc, @ps, @p, @fecha)"
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al guardar las correcciones. Error 2: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            End If

            '**************************************************************************
            comm.Parameters.Clear()
            ' Parameters for all three layouts are added whatever statement was chosen. Each
            ' INSERT or UPDATE uses only the names in its text, so @pc and @ps matter only for the
            ' last layout, and @p only for SIMCE and the last layout.
            comm.Parameters.AddWithValue("@id", prueba.Id)
            comm.Parameters.AddWithValue("@idal", IdAlumno)
            comm.Parameters.AddWithValue("@forma", forma)
            comm.Parameters.AddWithValue("@resp", resp)
            comm.Parameters.AddWithValue("@fecha", fecha)
            ' Values from res are sent as text with any decimal comma turned into a point, so a
            ' culture that formats two and a half as "2,5" still sends "2.5" to the database.
            comm.Parameters.AddWithValue("@b", res(0)(0).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@m", res(0)(1).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@o", res(0)(2).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@PPon", res(0)(3).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@PCer", res(0)(4).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@PAb", res(0)(5).ToString.Replace(",", "."))
            comm.Parameters.AddWithValue("@nota", notaFinal)
            comm.Parameters.AddWithValue("@pc", pc)
            comm.Parameters.AddWithValue("@ps", SIMCE(0)(0))
            ' @p takes psu for SIMCE and column 1 of the ResPSU table for the other types.
            If prueba.Tipo = "SIMCE" Then
                comm.Parameters.AddWithValue("@p", psu)
            Else
                comm.Parameters.AddWithValue("@p", SIMCE(0)(1))
            End If

            ' A failure here ends the routine before any DetalleAlumno row is written or the
            ' classification is updated.
            Try
                cn.Open()
                comm.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar las correcciones. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            'Se calcula el cálculo de los resultados por eje/Subeje/habilidad
            'Calculate the results of each ejes/subeje/habilidad('ejes/subeje/habilidad = axis/axis_subtopic/skill')

            Dim sql As String = ""
            ' The detail statement is chosen once, from the same lookup as the result row. With an
            ' earlier correction the rows are updated in place by test, student, Tipo code and Id;
            ' otherwise new rows are inserted.
            If fecha_anterior <> Nothing Then
                sql = "UPDATE DetalleAlumno" & prueba.Tipo & " SET B = @b, T = @total WHERE IdPrueba = @prueba AND IdAlumno = @alumno AND Tipo = @tipo AND Id = @esh"
            Else
                sql = "INSERT INTO DetalleAlumno" & prueba.Tipo & "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
            End If

            ' Each eje gets its own pauta and correct-answer table. cors(0, i) is picked by the
            ' row's position in ejes, so cors must be built in the same row order as ejes. A
            ' failed write ends the routine, and rows already written for earlier ejes stay in
            ' place.
            For Each Eje As DataRow In ejes.Rows

                Dim opcion As String = "Eje"
                ' Curr and SIMCE tests load the pauta by OAE instead of Eje. Their subejes
                ' likewise switch from Area to Indicador.
                If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
                    opcion = "OAE"
                End If

                ' matriz is reassigned to this eje's pauta. It is a ByVal array, so the caller's
                ' array is unchanged, and the overall result above was already computed from the
                ' original.
                matriz = prueba.loadPauta(rutacn, CInt(Eje(0).ToString), opcion)

                res = Funciones.DistResp(cors(0, ejes.Rows.IndexOf(Eje)), forma, resp, matriz, prueba.PtjeAbtasTodas(rutacn, IdAlumno), prueba.loadInfoAbtas(rutacn, False))
                comm.CommandText = sql
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@b", res(0)(0).ToString.Replace(",", "."))
                comm.Parameters.AddWithValue("@prueba", prueba.Id)
                comm.Parameters.AddWithValue("@alumno", IdAlumno)
                ' Tipo code 1 marks eje rows, 2 subeje rows and 3 habilidad rows in the shared
                ' DetalleAlumno table.
                comm.Parameters.AddWithValue("@tipo", 1)
                comm.Parameters.AddWithValue("@esh", Eje(0))
                ' T is the number of items counted for this eje. With 4 good, 2 wrong and 1
                ' omitted, B is 4 and T is 7.
                comm.Parameters.AddWithValue("@total", CDec(res(0)(0)) + CDec(res(0)(1)) + CDec(res(0)(2)))
                Try
                    cn.Open()
                    comm.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox(ErrorToString())
                    cn.Close()
                    Exit Sub
                End Try
            Next

            ' Same steps as for ejes, using cors(1, i) by the row's position in subejes and Tipo
            ' code 2.
            For Each SubEje As DataRow In subejes.Rows

                Dim opcion As String = "Area"
                If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
                    opcion = "Indicador"
                End If

                matriz = prueba.loadPauta(rutacn, CInt(SubEje(0).ToString), opcion)

                res = Funciones.DistResp(cors(1, subejes.Rows.IndexOf(SubEje)), forma, resp, matriz, prueba.PtjeAbtasTodas(rutacn, IdAlumno), prueba.loadInfoAbtas(rutacn, False))
                comm.CommandText = sql
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@b", res(0)(0).ToString.Replace(",", "."))
                comm.Parameters.AddWithValue("@prueba", prueba.Id)
                comm.Parameters.AddWithValue("@alumno", IdAlumno)
                comm.Parameters.AddWithValue("@tipo", 2)
                comm.Parameters.AddWithValue("@esh", SubEje(0))
                comm.Parameters.AddWithValue("@total", CDec(res(0)(0)) + CDec(res(0)(1)) + CDec(res(0)(2)))
                Try
                    cn.Open()
                    comm.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox(ErrorToString())
                    cn.Close()
                    Exit Sub
                End Try
            Next

            ' Habilidad rows load their pauta by Habilidad for every test type, and use cors(2, i)
            ' and Tipo code 3.
            For Each Hab As DataRow In habs.Rows
                Dim opcion As String = "Habilidad"

                matriz = prueba.loadPauta(rutacn, CInt(Hab(0).ToString), opcion)

                res = Funciones.DistResp(cors(2, habs.Rows.IndexOf(Hab)), forma, resp, matriz, prueba.PtjeAbtasTodas(rutacn, IdAlumno), prueba.loadInfoAbtas(rutacn, False))

                comm.CommandText = sql
                comm.Parameters.Clear()
                comm.Parameters.AddWithValue("@b", res(0)(0).ToString.Replace(",", "."))
                comm.Parameters.AddWithValue("@prueba", prueba.Id)
                comm.Parameters.AddWithValue("@alumno", IdAlumno)
                comm.Parameters.AddWithValue("@tipo", 3)
                comm.Parameters.AddWithValue("@esh", Hab(0))
                comm.Parameters.AddWithValue("@total", CDec(res(0)(0)) + CDec(res(0)(1)) + CDec(res(0)(2)))
                Try
                    cn.Open()
                    comm.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox(ErrorToString())
                    cn.Close()
                    Exit Sub
                End Try
            Next
            '****************************************************
            '****************************************************

            If prueba.Tipo <> "PME" Then
                ' PME, PTU and Universitario tests skip the classification update. For the rest,
                ' updateClasCorr receives c1, c2, the subject, the type and a date.
                If prueba.Tipo <> "PTU" Then
                    If prueba.Tipo <> "Universitario" Then
                        ' The earlier date is passed only when the student had a correction dated
                        ' before the new one. In every other case, including no earlier correction
                        ' or one dated on or after fecha, the new date is passed.
                        If fecha_anterior <> Nothing AndAlso fecha_anterior < fecha Then
                            updateClasCorr(rutacn, c1, c2, IdAlumno, prueba.Asig, prueba.Tipo, fecha_anterior)
                        Else
                            updateClasCorr(rutacn, c1, c2, IdAlumno, prueba.Asig, prueba.Tipo, fecha)
                        End If
                    End If
                End If
            End If

        End If

    End Sub

#End Region

End Class
