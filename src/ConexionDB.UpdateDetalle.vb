' Rebuilds the per-student detail rows of one test. It first deletes the rows for one pair of Tipo
' codes. It then reads the test's question-to-category map and the students' answers. For each
' answer row and each distinct category id, it scores the answers against that category's key and
' inserts one row. All work goes through the class-level cn, cmd and da, so the connection string
' is reset before every write and the parameters are cleared before every insert. The steps must
' run in this order: delete, map, answers, inserts. Any failure shows a message and ends the run,
' and whatever was already deleted or written stays.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports MySqlBackup
Imports System.Windows.Forms.DataVisualization.Charting
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data.OleDb
Imports MySql.Data.Types

Partial Public Class ConexionDB
    ''' <summary>
    ''' Replaces one test's detail rows in DetalleAlumno plus tipo. tipoesh picks which pair of
    ''' levels is rebuilt (Tipo 3 and 4 for tipoesh 3, Tipo 1 and 2 otherwise); the other pair's
    ''' rows stay. Any value other than 1 to 4 only deletes.
    ''' </summary>
    Public Shared Sub updateDetalle(ByVal rutacn As String, ByVal prueba As Long, ByVal tipo As String, ByVal tipoesh As Integer, ByVal pr As Estructuras.Prueba)
        ' The pattern matches when tipo holds at least one character that is not a letter, digit
        ' or underscore. Such a value is rejected before it is appended to any table name. An
        ' empty tipo has no such character, so it passes.
        If tipo Like "*[!A-Za-z0-9_]*" Then
            MsgBox("El tipo de prueba no es válido.", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End If
        ' Every query below uses the shared cn and cmd, so both are pointed at rutacn before
        ' anything runs.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' @t + 1 is evaluated by the server, so the delete covers two consecutive codes. With
        ' tipoesh 3, @t is 3 and Tipo 3 and 4 are removed. With any other tipoesh, including 4 or
        ' an out-of-range value, @t is 1 and Tipo 1 and 2 are removed.
        cmd.CommandText = "DELETE FROM DetalleAlumno" + tipo + " WHERE IdPrueba = @prueba AND Tipo IN (@t, @t + 1)"
        cmd.Parameters.Clear()
        ' The @prueba parameter added here stays on cmd for both SELECTs below. They add no
        ' parameters of their own, so a Parameters.Clear before them would leave @prueba unbound.
        cmd.Parameters.AddWithValue("@prueba", prueba)
        cmd.Parameters.AddWithValue("@t", If(tipoesh = 3, 3, 1))
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch exc As Exception
            MsgBox("Se produjo un error al eliminar los registros de detalle existentes. Error: " &
                   ErrorToString, MsgBoxStyle.Critical, "Error")
            ' A failed delete ends the run before anything is read or inserted.
            cn.Close()
            Exit Sub
        End Try
        Dim tblEje As New DataTable
        ' The map lists the category ids for each question, sorted by Pregunta. Each branch below
        ' takes the distinct values of one id column from it.
        cmd.CommandText = "SELECT * FROM EjesHabs" &
                          tipo + " WHERE IdPrueba = @prueba ORDER BY Pregunta"
        da.SelectCommand = cmd
        Try
            ' The data adapter opens and closes cn itself when the connection is closed, so no
            ' explicit Open is needed here.
            da.Fill(tblEje)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener la distribución de ejes y subejes de la prueba actual. Error: " &
                   ErrorToString, MsgBoxStyle.Critical, "Error")
            ' Returning here leaves the rows already deleted in place, with no replacements
            ' written.
            Exit Sub
        End Try
        Dim tblResp As New DataTable
        ' Every row of this table is scored separately. If a student has two rows for this test,
        ' that student gets two sets of inserted rows.
        cmd.CommandText = "SELECT IdAlumno, Respuesta, Forma FROM Resultados" &
                          tipo & " WHERE IdPrueba = @prueba"
        da.SelectCommand = cmd
        Try
            da.Fill(tblResp)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener las respuestas de los alumnos evaluados en la prueba actual. Error: " &
                   ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        ' These three tables are overwritten on every pass through the inner loops, so no value
        ' carries over from one category id to the next.
        Dim arrCorrectas() As DataTable
        Dim tblDist As New DataTable
        Dim arrPautas() As DataTable
        ' Every value of tipoesh still runs the delete and both SELECTs above. Only the branches
        ' below decide which rows are inserted.
        If tipoesh = 1 Or tipoesh = 2 Then
            ' The first pass writes Tipo 1 rows, one per answer row and eje id. The second pass
            ' writes Tipo 2 rows. For example, 30 answer rows, 4 eje ids and 3 area ids give 30 ×
            ' (4 + 3) = 210 inserts, each opening and closing its own connection.
            For Each rw As DataRow In tblResp.Rows
                ' This test compares the tipo argument. The tipoesh 3 branch tests pr.Tipo
                ' instead.
                If tipo = "TP" Then
                    ' ToTable(True, column) returns one row per distinct value of that column. For
                    ' example, questions mapped to ids 5, 5 and 7 yield ids 5 and 7, so each
                    ' answer row gets two inserts.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IDTP_OA").Rows
                        ' The answer key is loaded for the current id at the "Eje" level. Along
                        ' with PtjeAbtasTodas and loadInfoAbtas below, it is fetched again for
                        ' every pair of answer row and id.
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "Eje")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        ' A DBNull Respuesta becomes an empty string through ToString. Only the
                        ' first row of the returned table is read below.
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" &
                                          tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        ' The connector binds parameters by name, so the order they are added in
                        ' does not have to match their order in the INSERT.
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 1)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        ' T is the sum of the first three columns of the first row, and B is the
                        ' first column alone. For example, 4, 2 and 1 give B = 4 and T = 7. A cell
                        ' that CDec cannot convert raises an error outside the Try, which covers
                        ' only the write.
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            ' The connection opens and closes once per row. An error stops the
                            ' whole run, and rows already written stay.
                            ' loadPauta and loadInfoAbtas may have pointed the shared cn at the institutional
                            ' database, so the detail rows are written back through rutacn.
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            ' Shows the current error text, then stops every loop. Rows inserted
                            ' before this one stay in place.
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                Else
                    ' When tipo is not "TP", the same Tipo 1 rows are keyed by IdEje instead of
                    ' IDTP_OA.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdEje").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "Eje")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" &
                                          tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 1)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                End If
            Next
            ' The second pass starts only after every Tipo 1 row for every answer row is written.
            For Each rw As DataRow In tblResp.Rows
                ' For "TP" the second pass writes nothing. Such a test ends this branch with only
                ' Tipo 1 rows, even though its Tipo 2 rows were deleted above.
                If tipo = "TP" Then
                Else
                    ' Area ids are scored with the "Area" key level and stored as Tipo 2.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdArea").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "Area")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo +
                                          "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 2)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                End If
            Next
        ElseIf tipoesh = 3 Then
            ' The column chosen depends on the Prueba object's own Tipo, while the table names
            ' still come from the tipo argument.
            If pr.Tipo = "TP" Then
                For Each rw As DataRow In tblResp.Rows
                    ' Habilidad-level ids are written as Tipo 3, matching the Tipo 3 rows the
                    ' delete removed when tipoesh is 3.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IDTP_AE").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "Habilidad")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo +
                                          "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 3)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                Next
            Else
                For Each rw As DataRow In tblResp.Rows
                    ' For other test types, the Tipo 3 rows are keyed by IdHabilidad.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdHabilidad").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "Habilidad")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo +
                                          "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 3)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                Next
            End If
            ' The second pass of this branch starts after all Tipo 3 rows for every answer row are
            ' written. It fills Tipo 4, the other code the delete removed.
            If pr.Tipo = "TP" Then
                For Each rw As DataRow In tblResp.Rows
                    ' TP tests key their "OAH" rows by IDTP_CE.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IDTP_CE").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "OAH")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        ' A Tipo 4 row is stored only when tipoesh is 3, the one case in which the
                        ' delete covers Tipo 4.
                        cmd.Parameters.AddWithValue("@tipo", 4)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                Next
            Else
                For Each rw As DataRow In tblResp.Rows
                    ' For other test types, the Tipo 4 rows are keyed by IdOAH.
                    For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdOAH").Rows
                        arrPautas = pr.loadPauta(rutacn, _rw(0), "OAH")
                        arrCorrectas = Funciones.Correctas(arrPautas)
                        tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                     arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                        cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                        cmd.Parameters.AddWithValue("@prueba", prueba)
                        cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                        cmd.Parameters.AddWithValue("@tipo", 4)
                        cmd.Parameters.AddWithValue("@esh", _rw(0))
                        cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                        Try
                            cn.ConnectionString = rutacn
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch exc As Exception
                            MsgBox(ErrorToString)
                            cn.Close()
                            Exit Sub
                        End Try
                    Next
                Next
            End If
        ElseIf tipoesh = 4 Then
            ' This branch reuses codes 1 and 2, the same pair the tipoesh 1 and 2 branch writes
            ' and the delete clears. Running with tipoesh 4 therefore replaces rows written by a
            ' tipoesh 1 or 2 run, and vice versa.
            For Each rw As DataRow In tblResp.Rows
                ' Keys by IdOAE for every test type. The tipo argument and pr.Tipo are not checked
                ' in this branch.
                For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdOAE").Rows
                    arrPautas = pr.loadPauta(rutacn, _rw(0), "OAE")
                    arrCorrectas = Funciones.Correctas(arrPautas)
                    tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                 arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                    cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                    cmd.Parameters.AddWithValue("@prueba", prueba)
                    cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                    ' Rows scored with the "OAE" key level are stored under code 1.
                    cmd.Parameters.AddWithValue("@tipo", 1)
                    cmd.Parameters.AddWithValue("@esh", _rw(0))
                    cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                    Try
                        cn.ConnectionString = rutacn
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch exc As Exception
                        MsgBox(ErrorToString)
                        cn.Close()
                        Exit Sub
                    End Try
                Next
            Next
            For Each rw As DataRow In tblResp.Rows
                ' The second pass covers the distinct IdIndicador values, scored with the
                ' "Indicador" key level.
                For Each _rw As DataRow In tblEje.DefaultView.ToTable(True, "IdIndicador").Rows
                    arrPautas = pr.loadPauta(rutacn, _rw(0), "Indicador")
                    arrCorrectas = Funciones.Correctas(arrPautas)
                    tblDist = Funciones.DistResp(arrCorrectas, rw.Item("Forma"), rw.Item("Respuesta").ToString,
                                                 arrPautas, pr.PtjeAbtasTodas(rutacn, rw.Item("IdAlumno")), pr.loadInfoAbtas(rutacn, False))
                    cmd.CommandText = "INSERT INTO DetalleAlumno" & tipo + "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@b", CDec(tblDist(0)(0)))
                    cmd.Parameters.AddWithValue("@prueba", prueba)
                    cmd.Parameters.AddWithValue("@alumno", rw.Item("IdAlumno"))
                    ' Indicador rows are stored under code 2, completing the pair the delete
                    ' cleared for this tipoesh.
                    cmd.Parameters.AddWithValue("@tipo", 2)
                    cmd.Parameters.AddWithValue("@esh", _rw(0))
                    cmd.Parameters.AddWithValue("@total", CDec(tblDist(0)(0)) + CDec(tblDist(0)(1)) + CDec(tblDist(0)(2)))
                    Try
                        cn.ConnectionString = rutacn
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch exc As Exception
                        ' As in the other branches, a failed write ends the run and keeps the rows
                        ' already inserted.
                        MsgBox(ErrorToString)
                        cn.Close()
                        Exit Sub
                    End Try
                Next
            Next
        End If
    End Sub

End Class
