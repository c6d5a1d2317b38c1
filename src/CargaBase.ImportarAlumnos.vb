' Loads students from the Alumnos sheet of an Excel workbook into two MySQL databases: the agency
' base on cn and a global base on cn_main. It links each student to the agency and to the course
' named in the sheet. The work runs in two passes over class-level adapters and tables. First,
' every table and sheet is filled into memory, and each sheet row is validated and added as
' DataRows. Then seven adapter Updates push the pending rows out in a fixed order. Rejected rows
' go to an Errores sheet and already-loaded students to an Advertencias sheet, both recreated on
' each run.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Data.Sql

Partial Public Class CargaBase
    'Seccion de Declaración de variables globales de Clases

    ''' <summary>
    ''' Importa un lote de Alumnos a la base de datos asociada a una Agencia de Evaluación basado en un Excel disponible
    ''' </summary>
    ''' <param name="rutacn">Ruta de la base de datos de Alumnos de la agencia</param>
    ''' <param name="rutaexcel">Ruta del Excel en donde se encuentran los alumnos a cargar</param>
    ''' <param name="barracarga">Barra que indica el avance de carga. Debe estar inicializada previamente.</param>
    ''' <param name="IdClien">Id de la agencia a cargar</param>
    ''' <param name="ventana">Ventana a refrescar cada cierto tiempo</param>
    ''' <param name="tiempo">Etiqueta que muestra el paso en ejecución</param>
    ''' <remarks>Esta función abre el archivo Excel señalado y extrae la información de los alumnos y las guarda en la base señalada. También verifica que exista el curso
    ''' señalado para cada alumno, en caso de que no exista lo anota en el Excel de retorno. Si falta correo, se genera en base al RUT.</remarks>
    Public Shared Sub importarAlumnos(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal IdClien As Long, ByVal ventana As Form, ByVal tiempo As Windows.Forms.Label)

        tiempo.Text = "Validando Registros, por favor espere. (Paso 1 de 2)"
        ' The class-level tables are replaced with empty ones on each call, so rows left from an
        ' earlier import never reach this run's Updates.
        data = New DataTable
        data2 = New DataTable
        data3 = New DataTable
        data4 = New DataTable
        data5 = New DataTable
        data2_main = New DataTable
        data_main = New DataTable
        data_ole = New DataTable
        data2_ole = New DataTable
        data3_ole = New DataTable
        ' conter_ok counts students added to the agency base, conter_err counts rows sent to
        ' Advertencias, and cont_err counts rows sent to Errores; all three feed the summary at
        ' the end.
        Dim conter_err As Integer = 0
        Dim conter_ok As Integer = 0

        Dim cont_err As Integer = 0

        cn.ConnectionString = rutacn
        ' The insert commands leave IdAlumno out, so the server assigns it; the source-column name
        ' on each parameter binds it to the DataTable column of that name when Update runs.
        da.SelectCommand = New MySqlCommand("SELECT * FROM Alumnos", cn)
        da.InsertCommand = New MySqlCommand("INSERT INTO Alumnos(Rut,Nombre,Mail) VALUES (@Rut,@Nombre,@Mail)", cn)
        da.InsertCommand.Parameters.Add("@Rut", MySqlDbType.VarChar, 10, "Rut")
        da.InsertCommand.Parameters.Add("@Nombre", MySqlDbType.VarChar, 200, "Nombre")
        da.InsertCommand.Parameters.Add("@Mail", MySqlDbType.VarChar, 200, "Mail")

        da2.SelectCommand = New MySqlCommand("SELECT * FROM Cursos", cn)

        da3.SelectCommand = New MySqlCommand("SELECT * FROM RelAlumCur", cn)
        da3.InsertCommand = New MySqlCommand("INSERT INTO RelAlumCur(IdAlumno,IdCurso,IdRel,IdNivel) VALUES (@IdAlumno,@IdCurso,@IdRel,@IdNivel)", cn)
        da3.InsertCommand.Parameters.Add("@IdAlumno", MySqlDbType.Int64, 20, "IdAlumno")
        da3.InsertCommand.Parameters.Add("@IdCurso", MySqlDbType.Int64, 20, "IdCurso")
        da3.InsertCommand.Parameters.Add("@IdRel", MySqlDbType.Int64, 20, "IdRel")
        da3.InsertCommand.Parameters.Add("@IdNivel", MySqlDbType.Int64, 20, "IdNivel")

        ' Maps each course to the IdRel values of its grade through RelAsigGrad; each IdRel later
        ' yields one RelAlumCur row and one NivelAlumno row per new student.
        da4.SelectCommand = New MySqlCommand("SELECT R.IdRel, C.IdCurso FROM RelAsigGrad R INNER JOIN Cursos C ON R.IdGrado = C.IdGrado", cn)

        da5.SelectCommand = New MySqlCommand("SELECT * FROM NivelAlumno", cn)
        ' Only IdAlumno and IdRel come from the row; level 1, the current date and an average of 0
        ' are fixed in the SQL, so the other columns of data5 rows are not sent.
        da5.InsertCommand = New MySqlCommand("INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@IdAlumno, @IdRel, '1', CURDATE(), '0')", cn)
        da5.InsertCommand.Parameters.Add("@IdAlumno", MySqlDbType.Int64, 20, "IdAlumno")
        da5.InsertCommand.Parameters.Add("@IdRel", MySqlDbType.Int64, 20, "IdRel")

        da_main.SelectCommand = New MySqlCommand("SELECT * FROM Alumnos", cn_main)
        da_main.InsertCommand = New MySqlCommand("INSERT INTO Alumnos(Rut,Correo,Pass) VALUES (@Rut,@Correo,@Pass)", cn_main)
        da_main.InsertCommand.Parameters.Add("@Rut", MySqlDbType.VarChar, 10, "Rut")
        da_main.InsertCommand.Parameters.Add("@Correo", MySqlDbType.VarChar, 100, "Correo")
        da_main.InsertCommand.Parameters.Add("@Pass", MySqlDbType.VarChar, 20, "Pass")

        da2_main.SelectCommand = New MySqlCommand("SELECT * FROM RelAlumClien", cn_main)
        da2_main.InsertCommand = New MySqlCommand("INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)", cn_main)
        da2_main.InsertCommand.Parameters.Add("@IdAlumno", MySqlDbType.Int64, 20, "IdAlumno")
        da2_main.InsertCommand.Parameters.Add("@IdCliente", MySqlDbType.Int64, 20, "IdCliente")

        ' HDR=Yes makes the first sheet row the column names, so the Alumnos sheet needs Rut,
        ' Nombre, Curso and Mail headers; reads use the sheet name with $, while inserts target
        ' the table name without it.
        cn_ole.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;" & _
                              "Data Source='" & rutaexcel & "';" & _
                              "Extended Properties='Excel 12.0 Xml;HDR=Yes'"
        da_ole.SelectCommand = New OleDbCommand("SELECT * FROM [Alumnos$]", cn_ole)
        da2_ole.SelectCommand = New OleDbCommand("SELECT * FROM [Errores$]", cn_ole)
        da2_ole.InsertCommand = New OleDbCommand("INSERT INTO [Errores]([Rut],[Nombre],[Curso],[Mail],[Descripción]) VALUES (@Rut,@Nombre,@Curso,@Mail,@Descripcion)", cn_ole)
        da2_ole.InsertCommand.Parameters.Add("@Rut", OleDbType.Char, 10, "Rut")
        da2_ole.InsertCommand.Parameters.Add("@Nombre", OleDbType.Char, 200, "Nombre")
        da2_ole.InsertCommand.Parameters.Add("@Curso", OleDbType.Char, 200, "Curso")
        da2_ole.InsertCommand.Parameters.Add("@Mail", OleDbType.Char, 100, "Mail")
        da2_ole.InsertCommand.Parameters.Add("@Descripcion", OleDbType.Char, 255, "Descripción")

        da3_ole.SelectCommand = New OleDbCommand("SELECT * FROM [Advertencias$]", cn_ole)
        da3_ole.InsertCommand = New OleDbCommand("INSERT INTO [Advertencias]([Rut],[Nombre],[Curso],[Mail],[Descripción]) VALUES (@Rut,@Nombre,@Curso,@Mail,@Descripcion)", cn_ole)
        da3_ole.InsertCommand.Parameters.Add("@Rut", OleDbType.Char, 10, "Rut")
        da3_ole.InsertCommand.Parameters.Add("@Nombre", OleDbType.Char, 200, "Nombre")
        da3_ole.InsertCommand.Parameters.Add("@Curso", OleDbType.Char, 200, "Curso")
        da3_ole.InsertCommand.Parameters.Add("@Mail", OleDbType.Char, 100, "Mail")
        da3_ole.InsertCommand.Parameters.Add("@Descripcion", OleDbType.Char, 255, "Descripción")

        ' Both queries return the next auto_increment value of Alumnos in whatever schema the
        ' connection points at; that value seeds the in-memory ID counters below.
        cmd.Connection = cn
        cmd.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Alumnos'"

        cmd_main.Connection = cn_main
        cmd_main.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Alumnos'"

        cmd_ole.Connection = cn_ole
        cmd_ole.CommandText = "CREATE TABLE [Errores]([Rut] Char(10),[Nombre] Char(200),[Curso] Char(200),[Mail] Char(200),[Descripción] Char(255))"
        Try
            Try
                ' A workbook that cannot be opened ends the whole import here, before any database
                ' is read.
                cn_ole.Open()
            Catch ex As Exception

                MsgBox("Se produjo un error al leer el Excel entregado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
                Exit Sub
            End Try
            ' If the sheet already exists, CREATE TABLE throws and the outer Catch empties the
            ' sheet instead, so each run writes to a clean Errores sheet. The DROP relies on the
            ' connection still being open from the inner Open.
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            rehacerHoja("Errores")
            cn_ole.Close()
        End Try
        ' The warnings sheet goes through the same create-or-empty sequence as Errores.
        cmd_ole.CommandText = "CREATE TABLE [Advertencias]([Rut] Char(10),[Nombre] Char(200),[Curso] Char(200),[Mail] Char(200),[Descripción] Char(255))"
        Try
            Try
                cn_ole.Open()
            Catch ex As Exception

                MsgBox("Se produjo un error al leer el Excel entregado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
                Exit Sub
            End Try
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            rehacerHoja("Advertencias")
            cn_ole.Close()
        End Try


        Try
            ' Each Fill loads a whole table into memory; any failure stops the import before
            ' validation, so nothing has been written to either database yet.
            da.Fill(data)
        Catch ex As Exception

            MsgBox("Se produjo un Error al obtener los registros de alumnos almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da2.Fill(data2)
        Catch ex As Exception

            MsgBox("Se produjo un Error al obtener los registros de alumnos almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da3.Fill(data3)
        Catch ex As Exception

            MsgBox("Se produjo un Error al obtener los registros de alumnos almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da4.Fill(data4)
        Catch ex As Exception

            MsgBox("Se produjo un Error al obtener los registros de alumnos almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try


        Try
            da5.Fill(data5)
        Catch ex As Exception

            MsgBox("Se produjo un Error al obtener los registros de alumnos almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da_main.Fill(data_main)
        Catch ex As Exception

            MsgBox("Se produjo un error al obtener los registros de alumnos almacenados en la base de datos global. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da2_main.Fill(data2_main)
        Catch ex As Exception

            MsgBox("Se produjo un error al obtener los registros de alumnos almacenados en la base de datos global. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        Try
            ' data_ole holds the rows to import; data2_ole and data3_ole are filled so their
            ' columns exist for the rows added during validation.
            da_ole.Fill(data_ole)
        Catch ex As Exception

            MsgBox("Se produjo un error al obtener los registros de alumnos presentes en el archivo indicado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try
        Try
            da2_ole.Fill(data2_ole)
        Catch ex As Exception

            MsgBox("Se produjo un error al obtener los registros de alumnos presentes en el archivo indicado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        Try
            da3_ole.Fill(data3_ole)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de alumnos presentes en el archivo indicado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' Each sheet row advances the bar exactly once, in whichever branch it ends, so Value
        ' reaches Maximum; a second increment for the same row could push Value past Maximum and
        ' throw.
        barracarga.Maximum = data_ole.Rows.Count
        Try
            cn.Open()
            ' ExecuteScalar returns the next auto_increment value, which is kept as the seed for
            ' local ID generation.
            seed = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception

            MsgBox("Se produjo un error al consultar los valores autoincrementales de los registros de alumnos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        Try
            cn_main.Open()
            seed_main = cmd_main.ExecuteScalar
            cn_main.Close()
        Catch ex As Exception

            MsgBox("Se produjo un error al consultar los valores autoincrementales de los registros de alumnos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            cn_main.Close()
            Exit Sub
        End Try
        ' A duplicate Rut in the agency table, or a duplicate Correo in the global table, makes
        ' Rows.Add throw; the catch blocks in the loop treat that as an already-known student.
        ' Seeding IdAlumno with the server's next value lines up the IDs given in memory with
        ' those the server assigns on insert. That lets the RelAlumCur, NivelAlumno and
        ' RelAlumClien rows use them before any Update.
        data.Columns("Rut").Unique = True
        data.Columns("IdAlumno").AutoIncrement = True
        data.Columns("IdAlumno").AutoIncrementSeed = seed
        data.Columns("IdAlumno").AutoIncrementStep = 1
        data_main.Columns("Correo").Unique = True
        data_main.Columns("IdAlumno").AutoIncrement = True
        data_main.Columns("IdAlumno").AutoIncrementSeed = seed_main
        data_main.Columns("IdAlumno").AutoIncrementStep = 1
        Dim Err_main As Long = 0 'Contador de errores
        Dim Err As Long = 0
        Dim Falla_main As Long
        ' Checks run in the order course, RUT, then name; the first failing check writes the row
        ' to Errores and moves on to the next row.
        For Each row As DataRow In data_ole.Rows
            ventana.Refresh()
            ' Single quotes are doubled so a course name containing one stays a valid DataTable
            ' filter; the first match is the course used for the relations later.
            Dim oldRowsCur As DataRow() = data2.Select("Nombre = '" & row.Item("Curso").ToString.Replace("'", "''") & "'")

            'Verifica existencia del curso, en caso de que no existe sólo se avisará en el log y se usará la planilla de error

            If oldRowsCur.Length < 1 Then
                'Curso no encontrado.

                data2_ole.Rows.Add(New Object() {row.Item("Rut").ToString, row.Item("Nombre").ToString, row.Item("Curso").ToString, row.Item("Mail").ToString, "Curso no existente en la base de datos"})
                cont_err = cont_err + 1
                barracarga.Value += 1
            Else
                'Curso encontrado. Se verifica el RUT
                If Funciones.verRut(row.Item("Rut").ToString) = False Then
                    'RUT Inválido
                    data2_ole.Rows.Add(New Object() {row.Item("Rut").ToString, row.Item("Nombre").ToString, row.Item("Curso").ToString, row.Item("Mail").ToString, "RUT no válido"})
                    cont_err = cont_err + 1
                    barracarga.Value += 1
                Else
                    If IsDBNull(row.Item("Nombre")) = True OrElse IsNothing(row.Item("Nombre")) = True OrElse Trim(row.Item("Nombre").ToString).Length = 0 Then
                        'Nombre Inválido
                        data2_ole.Rows.Add(New Object() {row.Item("Rut").ToString, row.Item("Nombre").ToString, row.Item("Curso").ToString, row.Item("Mail").ToString, "Nombre en blanco"})
                        cont_err = cont_err + 1
                        barracarga.Value += 1
                    Else
                        'Ingreso de Alumno a Base Principal
                        Falla_main = 0
                        ' Falla_main starts at zero and becomes positive only once a global ID is
                        ' known, which the Finally block checks.
                        Try
                            If IsDBNull(row.Item("Mail")) = True OrElse IsNothing(row.Item("Mail")) = True OrElse row.Item("Mail").ToString.Length = 0 Then
                                row.Item("Mail") = row.Item("Rut").ToString & "@correo.example"
                            Else
                                If row.Item("Mail").ToString.IndexOf("@") < 0 Then
                                    row.Item("Mail") = row.Item("Rut").ToString & "@correo.example"
                                End If
                            End If
                            ' Nothing in the first slot lets the auto-increment column assign
                            ' IdAlumno; the array order follows the column order of the global
                            ' Alumnos table.
                            data_main.Rows.Add(New Object() {Nothing, row.Item("Rut"), row.Item("Mail"), generaClave(10), Nothing})
                            ' Subtracts the number of earlier failed adds from the new row's ID;
                            ' e.g. a new row showing 105 after two failed adds gives 103.
                            Falla_main = CLng(data_main(data_main.Rows.Count - 1).Item("IdAlumno")) - Err_main
                        Catch ex As Exception
                            Err_main = Err_main + 1 'Contador de errores de la base principal
                            ' A clash on Correo with the same Rut means the student already exists
                            ' globally, so control falls through to reuse that student's ID; a
                            ' clash with a different Rut rejects the row.
                            If data_main.Select("Correo = '" & row.Item("Mail").ToString.Replace("'", "''") & "'").Length > 0 Then 'En caso de que haya fallado el correo, verifica si corresponde al mismo RUT
                                If data_main.Select("Correo = '" & row.Item("Mail").ToString.Replace("'", "''") & "' AND Rut = '" & row.Item("Rut").ToString & "'").Length = 0 Then
                                    data2_ole.Rows.Add(New Object() {row.Item("Rut").ToString, row.Item("Nombre").ToString, row.Item("Curso").ToString, row.Item("Mail").ToString, "Correo asociado a otro RUT"})
                                    cont_err = cont_err + 1
                                    barracarga.Value += 1
                                    Continue For 'Salta la iteracion en caso de que el correo exista y no corresponda al mismo RUT, para evitar contar al alumno como ingresado a la base secundaria.
                                End If
                            End If
                            ' Takes the existing global ID found by Rut, so the agency link below
                            ' is still made for students already in the global base.
                            Falla_main = data_main.Select("Rut = '" & row.Item("Rut").ToString & "'")(0).Item("IdAlumno")
                        Finally
                            ' Zero means no ID has been set for this row yet.
                            If Falla_main > 0 Then
                                ' Adds the student-to-agency link only if that pair is not already
                                ' present, so re-importing a student does not duplicate it. When
                                ' Continue For leaves from the Catch, this block still runs, but
                                ' Falla_main is still zero, so no link is added.
                                If data2_main.Select("IdAlumno = '" & Falla_main.ToString & "' AND IdCliente = '" & IdClien.ToString & "'").Length = 0 Then
                                    data2_main.Rows.Add(New Object() {Falla_main, IdClien})
                                End If
                            End If
                        End Try
                        'Fin de ingreso de alumnos en Base Principal

                        '------------------------------------------------------------------------------------------------------------
                        'Ingreso de Alumnos en Base Secundaria.

                        Try
                            ' A Rut already in the agency base fails the unique constraint here,
                            ' and the row goes to Advertencias instead of Errores, with no course
                            ' relation added.
                            data.Rows.Add(New Object() {Nothing, row.Item("Rut"), row.Item("Nombre"), row.Item("Mail"), Nothing})
                            ' From here, Falla_main holds the agency-base ID, computed with the
                            ' same subtraction as above using this base's own failure count; the
                            ' course relations below use it.
                            Falla_main = CLng(data(data.Rows.Count - 1).Item("IdAlumno")) - Err 'Diferencia el indice del ultimo ingresado exitosamente con el indice Máximo.
                        Catch ex As Exception
                            Err = Err + 1 'Cuenta los errores que se han producido
                            data3_ole.Rows.Add(New Object() {row.Item("Rut").ToString, row.Item("Nombre").ToString, row.Item("Curso").ToString, row.Item("Mail").ToString, "Alumno previamente ingresado"})
                            conter_err = conter_err + 1
                            barracarga.Value += 1
                            Continue For
                        End Try

                        ' Relations are created only for an ID that has none yet; an existing
                        ' relation shows a message, but the row still counts as loaded.
                        Dim oldRowsRel As DataRow() = data3.Select("IdAlumno = '" & Falla_main.ToString & "'")

                        If oldRowsRel.Length = 0 Then
                            Dim oldRowsAsig As DataRow()
                            ' One RelAlumCur row and one NivelAlumno row are added per IdRel of
                            ' the course's grade; a course whose grade has no IdRel still loads
                            ' the student, with no relations.
                            oldRowsAsig = data4.Select("IdCurso = '" & oldRowsCur(0).Item("IdCurso").ToString & "'")
                            For Each asig As DataRow In oldRowsAsig
                                ' The array values fill each table's columns in the order SELECT *
                                ' returned them.
                                data3.Rows.Add(New Object() {Falla_main, CLng(oldRowsCur(0).Item("IdCurso")), CLng(asig.Item("IdRel")), 1})
                                data5.Rows.Add(New Object() {Falla_main, Nothing, Nothing, CLng(asig.Item("IdRel")), Nothing})
                            Next
                        Else
                            MsgBox("Inconsistencia de registro")
                        End If
                        barracarga.Value += 1
                        conter_ok = conter_ok + 1
                    End If
                End If
            End If
        Next
        ' The bar is reused for the write pass, one step per Update.
        barracarga.Value = 0
        barracarga.Maximum = 7
        tiempo.Text = "Ingresando Registros, por favor espere. (Paso 2 de 2)"
        ventana.Refresh()
        ' Updates run in a fixed order: the sheets first, then each base's Alumnos before the
        ' tables whose rows reference its IDs. A failure skips every later Update, while the
        ' earlier ones stay written.
        Try
            da2_ole.Update(data2_ole)
            barracarga.Value += 1
            ventana.Refresh()

            da3_ole.Update(data3_ole)
            barracarga.Value += 1
            ventana.Refresh()

            da_main.Update(data_main)
            barracarga.Value += 1
            ventana.Refresh()

            da2_main.Update(data2_main)
            barracarga.Value += 1
            ventana.Refresh()


            da.Update(data)
            barracarga.Value += 1
            ventana.Refresh()

            da3.Update(data3)
            barracarga.Value += 1
            ventana.Refresh()

            da5.Update(data5)
            barracarga.Value += 1
            ventana.Refresh()
        Catch ex As Exception
            ' After a write failure, the summary below still reports the counts from validation.
            MsgBox(ErrorToString)

        End Try

        MsgBox("Alumnos ingresados correctamente: " & conter_ok.ToString & vbLf & "Mal ingresados al Excel : " & conter_err.ToString & vbLf & "Otros Problemas: " & cont_err.ToString, MsgBoxStyle.OkOnly, "")
    End Sub


End Class
