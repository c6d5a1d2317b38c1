' Imports a spreadsheet of students into the local MySQL database through the shared connection cn
' and command cmd. When web is set, each student is first registered or updated in the central
' database over cn_main. Excel is driven through Interop. Rows are read from row 2 until column C
' is empty, and each row is checked in turn for a known course name, a valid RUT and, for web
' imports, an e-mail. Each row's result is written back as a fill colour on the sheet, with a
' message in column E or F, and the progress bar is stepped for most outcomes. At the end the
' workbook is saved, Excel is closed and three counters are reported.
Imports MySql.Data.MySqlClient
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class CargaBase

    ''' <summary>
    ''' rutacn is the local connection string, rutaexcel the workbook path, aaa the form repainted
    ''' on each row, cliente the id stored in RelAlumClien and web the switch for central
    ''' registration. The one cmd object is reused for every query, so each step clears and rebinds
    ''' its parameters before it runs.
    ''' </summary>
    Public Shared Sub importarAlumnos53(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal aaa As Form, ByVal cliente As Integer, ByVal web As Boolean)
        ' controits counts students enrolled. contprobs counts yellow rows (unknown course,
        ' missing mail, already in the course). otros counts red rows (bad RUT, mail already used
        ' centrally).
        Dim otros, controits, contprobs As Integer
        Dim idCurso As Integer = 0
        Dim idAlumno As Integer = 0

        data = New DataTable
        data2 = New DataTable
        data3 = New DataTable
        data_ole = New DataTable
        data2_ole = New DataTable
        data3_ole = New DataTable

        contprobs = 0
        controits = 0
        otros = 0
        ' A new Excel instance has only the workbook just opened, so Workbooks(1) is that file and
        ' Worksheets(1) is its first sheet.
        exapp = New Excel.Application()
        exapp.Workbooks.Open(rutaexcel)
        exbook = exapp.Workbooks(1)
        exsheet = exbook.Worksheets(1)

        cn.ConnectionString = rutacn
        cmd.Connection = cn

        ' Row 1 is the header, so the bar's maximum leaves it out: a used range of 31 rows gives
        ' 30 data rows.
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        barracarga.Value = 0

        With exsheet.Cells
            ' When A1 is empty, the header RUT is written there before the row count u is taken.
            If .range("A1").Value Is Nothing Then
                .Range("A1").Value = "RUT"
            End If
            ' u is used as the last row number, and data starts at row 2.
            Dim u As Integer = exsheet.UsedRange.Rows.Count
            '***************ACÁ COMIENZA LA ITERACIÓN EN EL EXCEL PARA LLENAR LA TABLA*******************
            For i As Integer = 2 To u
                ' Repaints the form on each row, because the loop runs on the UI thread and would
                ' otherwise freeze the window.
                aaa.Refresh()
                ' An empty course cell in column C ends the whole import, not just this row, so
                ' any rows below it are never read.
                If .Range("C" + i.ToString).Value Is Nothing Then
                    Exit For
                End If
                cmd.Connection = cn
                ' Matches the course by its exact name in column C. When nothing matches,
                ' ExecuteScalar returns Nothing and CInt turns it into 0, which the check below
                ' treats as an unknown course.
                cmd.CommandText = "SELECT C.IdCurso FROM Cursos C WHERE C.Nombre = @Nombre"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Nombre", .Range("C" + i.ToString).Value.ToString())
                Try
                    cn.Open()
                    idCurso = CInt(cmd.ExecuteScalar())
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn.Close()
                End Try
                '***************COMPROBAR CURSO************************
                If idCurso <= 0 Then
                    ' Colour codes used on the sheet: 6 (yellow) goes with contprobs, 3 (red) goes
                    ' with otros, and 4 (green) marks success.
                    .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 6
                    .Range("E" + i.ToString, "E" + i.ToString).Value = "Curso mal escrito o no ingresado a la Base."
                    barracarga.Value += 1
                    contprobs = contprobs + 1
                    Continue For
                End If
                '*******************COMPROBAR RUT**************************
                Try
                    ' A false result and an exception are handled the same way. An empty A cell
                    ' makes .Value Nothing, so ToString throws and the row is marked red.
                    If Funciones.verRut(.Range("A" + i.ToString).Value.ToString()) = False Then
                        barracarga.Value += 1
                        .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 3
                        .Range("E" + i.ToString, "E" + i.ToString).Value = "RUT no válido."
                        otros = otros + 1
                        Continue For
                    End If
                Catch ex As Exception
                    barracarga.Value += 1
                    .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 3
                    .Range("E" + i.ToString, "E" + i.ToString).Value = "RUT no válido."
                    otros = otros + 1
                    Continue For
                End Try

                '--MAIL --
                Dim mail_str As String = .Range("D" + i.ToString).Value & ""
                ' mail_str is never Nothing, because the D cell value is concatenated with an
                ' empty string. Only web imports reject an empty mail; local imports store it as
                ' is.
                If web = True Then
                    If mail_str = "" Then
                        ' Skips a web row with no mail after painting A through Y yellow.
                        .Range("A" + i.ToString, "Y" + i.ToString).Interior.ColorIndex = 6
                        .Range("E" + i.ToString, "E" + i.ToString).Value = "No ingresado, No hay correo."
                        contprobs = contprobs + 1
                        Continue For
                    End If

                    cmd.Connection = cn_main
                    '-- Verificando existencia alumno en sistema central --
                    cmd.CommandText = "SELECT IdAlumno FROM Alumnos R WHERE Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Rut", .Range("A" + i.ToString).Value.ToString())
                    Dim existealum = 0

                    Try
                        cn_main.Open()
                        existealum = CInt(cmd.ExecuteScalar())
                        cn_main.Close()
                    Catch ex As Exception
                        ' A failed central lookup stops the whole import. The workbook is saved
                        ' first, so the colours and messages written so far are kept.
                        MsgBox("Se produjo un error al importar los datos main. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                        exbook.Save()
                        cn_main.Close()
                        exapp.Quit()
                        Funciones.cerrarExcel()
                        Exit Sub
                    End Try

                    '-- Existe alumno --
                    If existealum < 1 Then
                        ' Compruebo que no exista el mail 
                        cmd.Connection = cn_main
                        cmd.CommandTimeout = 999999
                        ' Creates the central student with the RUT, the mail and a Pass value from
                        ' generaClave(10).
                        cmd.CommandText = "INSERT INTO Alumnos(Rut,Correo,Pass) VALUES (@Rut,@Correo,@Pass)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@Rut", .Range("A" + i.ToString).Value.ToString())
                        cmd.Parameters.AddWithValue("@Correo", mail_str)
                        cmd.Parameters.AddWithValue("@Pass", generaClave(10))
                        Try
                            'Agrego alumno a la BBDD Central
                            cn_main.Open()
                            cmd.ExecuteNonQuery()
                            cn_main.Close()

                            'Saco el ID del Alumno que acabo de insertar
                            cmd.CommandText = "SELECT IdAlumno FROM Alumnos WHERE Rut = @Rut"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@Rut", .Range("A" + i.ToString).Value.ToString())
                            cn_main.Open()
                            existealum = CLng(cmd.ExecuteScalar())
                            cn_main.Close()
                        Catch ex As Exception
                            cn_main.Close()
                            ' The COUNT reuses the @Correo parameter still bound from the INSERT,
                            ' so it checks whether that mail already exists centrally.
                            cmd.CommandText = "SELECT COUNT(*) FROM Alumnos WHERE Correo = @Correo"
                            cn_main.Open()

                            ' A mail already in use marks the row red and skips it. Continue For
                            ' still runs the Finally block, but existealum is still at most 0
                            ' there, so no client link is made.
                            If CInt(cmd.ExecuteScalar) > 0 Then
                                cn_main.Close()
                                ' Si es > 0, el mail ya existe en el sistema
                                barracarga.Value += 1
                                Dim str_in = ""
                                str_in = mail_str
                                .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 3
                                .Range("E" + i.ToString, "E" + i.ToString).Value = "Correo ya utilizado en base de datos. (" + str_in + ")"
                                otros = otros + 1
                                Continue For
                            End If
                            cn_main.Close()
                        Finally
                            ' Runs after a successful insert or after a failure that was not a
                            ' mail clash. It inserts into RelAlumClien only when no row exists for
                            ' this student and cliente, so repeated imports don't duplicate the
                            ' link.
                            If existealum > 0 Then
                                cmd.CommandText = "Select COUNT(*) FROM RelAlumClien WHERE IdAlumno = @IdAlumno And IdCliente = @IdCliente"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@IdAlumno", existealum)
                                cmd.Parameters.AddWithValue("@IdCliente", cliente)
                                cn_main.Open()
                                If CInt(cmd.ExecuteScalar) < 1 Then
                                    cn_main.Close()
                                    cmd.CommandText = "INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)"
                                    cn_main.Open()
                                    cmd.ExecuteNonQuery()
                                    cn_main.Close()
                                Else
                                    cn_main.Close()
                                End If

                            End If
                        End Try
                    Else
                        cmd.Connection = cn_main
                        ' A student already present centrally gets the spreadsheet mail written
                        ' over the stored one. A failed update is swallowed and the row goes on.
                        cmd.CommandText = "UPDATE Alumnos SET Correo = @Correo WHERE IdAlumno = @alumno"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@alumno", existealum)
                        cmd.Parameters.AddWithValue("@Correo", mail_str)
                        Try
                            cn_main.Open()
                            cmd.ExecuteNonQuery()
                            cn_main.Close()
                        Catch ex As Exception
                            cn_main.Close()
                        End Try

                        ' Compruebo si existe relación entre el alumno y el cliente
                        cmd.CommandText = "Select COUNT(*) FROM RelAlumClien WHERE IdAlumno = @IdAlumno And IdCliente = @IdCliente"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@IdAlumno", existealum)
                        cmd.Parameters.AddWithValue("@IdCliente", cliente)
                        cn_main.Open()
                        ' Si es < 1, no existe relación
                        If CInt(cmd.ExecuteScalar) < 1 Then
                            cn_main.Close()
                            cmd.CommandText = "INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)"
                            cn_main.Open()
                            cmd.ExecuteNonQuery()
                            cn_main.Close()
                        Else
                            cn_main.Close()
                            'Si la relación ya existe, dejo que continúe y lo ingrese en la BBDD local.
                        End If
                    End If
                End If

                ' Points the shared command back at the local database for the rest of the row.
                cn.ConnectionString = rutacn
                cmd.Connection = cn

                'Si el curso existe: ingresa o edita
                cmd.CommandText = "INSERT INTO Alumnos(Rut, Nombre, Mail) VALUES (@Rut, @Nombre, @Mail)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Rut", .Range("A" + i.ToString).Value.ToString())
                cmd.Parameters.AddWithValue("@Nombre", .Range("B" + i.ToString).Value.ToString())
                cmd.Parameters.AddWithValue("@Mail", mail_str)

                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    ' The readback reuses the @Rut parameter still bound from the INSERT.
                    cmd.CommandText = "Select (A.IdAlumno) FROM Alumnos A WHERE Rut = @Rut"
                    cn.Open()
                    idAlumno = CInt(cmd.ExecuteScalar())
                    cn.Close()
                Catch ex As MySqlException
                    cn.Close()
                    cmd.CommandText = "Select A.IdAlumno FROM Alumnos A WHERE Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Rut", .Range("A" + i.ToString).Value.ToString())
                    cn.Open()
                    idAlumno = CInt(cmd.ExecuteScalar())
                    cn.Close()
                    cmd.CommandTimeout = 999999
                    cmd.CommandText = "UPDATE Alumnos SET Nombre = @nombre, Mail = @mail WHERE IdAlumno = @alumno"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nombre", .Range("B" + i.ToString).Value.ToString())
                    cmd.Parameters.AddWithValue("@alumno", idAlumno)
                    cmd.Parameters.AddWithValue("@mail", mail_str)
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex1 As Exception
                        ' A failed edit is only reported. The row continues with the idAlumno
                        ' found by the lookup just before it.
                        MsgBox("Se produjo un error al editar el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                        cn.Close()
                    End Try
                End Try
                'Con estas líneas verifico si el alumno ya estaba previamente registrado en otro curso.
                ' -1 means the student is already in this course.
                cmd.CommandText = "Select CASE WHEN SUM(R.IdCurso = @Curso) > 0 THEN -1 ELSE COUNT(*) END FROM RelAlumCur R WHERE R.IdAlumno = @Alumno"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Alumno", idAlumno)
                cmd.Parameters.AddWithValue("@Curso", idCurso)

                Dim existeAlumno As Integer = 0

                Try
                    cn.Open()
                    existeAlumno = CInt(cmd.ExecuteScalar())
                    cn.Close()
                Catch ex As Exception
                    ' A failed check stops the whole import and closes Excel.
                    MsgBox("Se produjo un Error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn.Close()
                    exapp.Quit()
                    Funciones.cerrarExcel()
                    Exit Sub
                End Try

                ' A student linked only to other courses loses every RelAlumCur and NivelAlumno
                ' row. Resetting existeAlumno to 0 then lets the block below re-enrol the student
                ' in the spreadsheet's course.
                If existeAlumno > 0 Then
                    cmd.CommandText = "DELETE FROM RelAlumCur WHERE IdAlumno =  @alumno"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@alumno", idAlumno)
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                        cmd.CommandText = "DELETE FROM NivelAlumno WHERE IdAlumno = @alumno"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@alumno", idAlumno)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                            existeAlumno = 0
                            ' Marks column F yellow to show the student was moved from another
                            ' course.
                            .Range("F" + i.ToString, "F" + i.ToString).Interior.ColorIndex = 6
                            .Range("F" + i.ToString, "F" + i.ToString).Value = "Se Cambio de curso"
                        Catch ex As Exception
                            cn.Close()
                            Exit Sub
                        End Try
                    Catch ex As Exception
                        cn.Close()
                        Exit Sub
                    End Try
                End If

                ' Reached with 0 for new students or those just moved from another course. A -1
                ' from the query above goes to the Else branch.
                If existeAlumno = 0 Then
                    'Ingreso acá alumno y asignaturas a las que pertenece:
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Cursos C ON R.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Curso", idCurso)

                    Dim tablaaux As New DataTable
                    Try
                        cn.Open()
                        tablaaux.Load(cmd.ExecuteReader())
                        cn.Close()
                    Catch ex As Exception
                        ' If the load fails, tablaaux stays empty and the loop below inserts
                        ' nothing.
                        MsgBox("Se produjo un error al importar los datos. Error en selección de asignatura: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                        cn.Close()
                    End Try

                    For Each rrr As DataRow In tablaaux.Rows
                        cmd.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@Alumno, @Curso, @Rel, '1')"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@Alumno", idAlumno)
                        cmd.Parameters.AddWithValue("@Curso", idCurso)
                        cmd.Parameters.AddWithValue("@Rel", rrr(0))
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            ' One failed RelAlumCur insert stops the whole import and closes
                            ' Excel.
                            MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                            cn.Close()
                            exapp.Quit()
                            Funciones.cerrarExcel()
                            Exit Sub
                        End Try
                    Next

                    'Ingreso el nivel del alumno para cada una de las asignaturas

                    Dim tablaasignaturas As New DataTable

                    ' The same relations are reached again through Grados. @Curso is still bound
                    ' from the earlier query, because the parameters were last cleared inside the
                    ' loop above and rebound with it.
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Grados G ON R.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
                    Try
                        cn.Open()
                        tablaasignaturas.Load(cmd.ExecuteReader())
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al importar los datos. Error en relacionar grados y asignaturas: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                        cn.Close()
                    End Try

                    For Each rrr As DataRow In tablaasignaturas.Rows
                        ' Each relation gets a NivelAlumno row with level 1, today's date and an
                        ' average of 0. A failed insert is reported and the loop moves on to the
                        ' next relation.
                        cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@alumno, @rel, @niv, @fecha, @prom)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@alumno", idAlumno)
                        cmd.Parameters.AddWithValue("@rel", rrr(0))
                        cmd.Parameters.AddWithValue("@niv", 1)
                        cmd.Parameters.AddWithValue("@fecha", Date.Today)
                        cmd.Parameters.AddWithValue("@prom", 0)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            cn.Close()
                            MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                        End Try
                    Next
                    ' A row that gets here counts as a successful enrolment and is painted green.
                    barracarga.Value += 1
                    .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 4
                    controits = controits + 1
                Else
                    ' The -1 case, where the student is already enrolled in this exact course, is
                    ' painted yellow and counted in contprobs.
                    barracarga.Value += 1
                    .Range("A" + i.ToString, "D" + i.ToString).Interior.ColorIndex = 6
                    .Range("E" + i.ToString, "E" + i.ToString).Value = "Alumno previamente ingresado"
                    contprobs = contprobs + 1
                End If
            Next i
        End With

        ' Saving keeps every colour and message written on the sheet, so the file shows the result
        ' of each row.
        exbook.Save()
        exapp.Quit()
        Funciones.cerrarExcel()

        ' The summary reports controits, contprobs and otros, in the same groups as the yellow and
        ' red colours.
        MsgBox("Alumnos ingresados correctamente: " + controits.ToString() + vbLf + "Mal ingresados al Excel : " + contprobs.ToString() + vbLf + "Otros Problemas: " + otros.ToString(), MsgBoxStyle.OkOnly, "")
    End Sub

End Class
