Imports MySql.Data.MySqlClient

Partial Public Class CargaBase

    ' DECLARACIONES PRIVADAS
    ' ----------------------


    ' FUNCI'ON PARA CARGAR DATOS DE CURSOS ---------------------

    ' Recibe las rutas del archivos Excel y de la cadena de conexión al Servidor, así como la barra de progreso ---
    Public Shared Sub importarCursos(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar)
        ' code counts rows accepted into the table. cex counts rows written to Errores or
        ' Advertencias.
        Dim cex As Integer = 0, cac As Integer = 0, code As Integer = 0
        Dim d As Long
        ' These are shared fields, so fresh tables keep rows from a previous call out of this one.
        data = New DataTable
        data2_main = New DataTable
        data_main = New DataTable
        data_ole = New DataTable
        ' The connections, commands and adapters are never created in this method, so they must
        ' exist before it is called.
        cn.ConnectionString = rutacn
        ' Adaptador al main
        da.SelectCommand = New MySqlCommand("SELECT * FROM Cursos", cn)
        da.InsertCommand = New MySqlCommand("INSERT INTO Cursos(Nombre,IdGrado) VALUES (@Nombre,@IdGrado)", cn)
        da.InsertCommand.Parameters.Add("@Nombre", MySqlDbType.VarChar, 200, "Nombre")
        da.InsertCommand.Parameters.Add("@IdGrado", MySqlDbType.Int64, 20, "IdGrado")

        ' Adaptador al docente (Excel)
        cn_ole.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" + rutaexcel + "';Extended Properties='Excel 12.0 Xml;HDR=Yes'"
        ' HDR=Yes makes the first row of the Cursos sheet the column names: Curso, Grado and Id
        ' Grado.
        da_ole.SelectCommand = New OleDb.OleDbCommand("SELECT * FROM [Cursos$]", cn_ole)
        cmd.Connection = cn
        'Comando para buscar el inicio del auto_increment
        cmd.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Cursos'"
        ' Se implementa una tabla de "Errores" en Excel con las columnas presentes --------
        cmd_ole.Connection = cn_ole
        ' The shared command may still hold parameters from an earlier call.
        cmd_ole.Parameters.Clear()
        cmd_ole.CommandText = "CREATE TABLE [Errores]([Curso] Char(200),[Grado] Char(200),[Id Grado] Integer,[Descripción] Char(255))"
        ' ---------------------

        Try
            cn_ole.Open()
        Catch ex As Exception
            MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")           ' vbCritical
            MsgBox("Carga finalizada sin éxito", vbInformation, "Error")
            Exit Sub
        End Try
        Try
            ' The first run creates the Errores sheet. On later runs the CREATE fails because the
            ' sheet exists, so the catch empties it instead and each run reports only its own
            ' rows.
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            Try
                rehacerHoja("Errores")       ' Borra todos los errores que pudiese haber en el Excel
                cn_ole.Close()
            Catch exx As Exception
                MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + exx.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")           ' vbCritical
                cn_ole.Close()
                Exit Sub
            End Try
        End Try
        cmd_ole.CommandText = "CREATE TABLE [Advertencias]([Curso] Char(200),[Grado] Char(200),[Id Grado] Integer,[Descripción] Char(255))"
        Try
            cn_ole.Open()
        Catch ex As Exception
            MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")           ' vbCritical
            MsgBox("Carga finalizada sin éxito", vbInformation, "Error")
            Exit Sub
        End Try
        Try
            ' Same create-or-empty pattern as Errores, applied to the Advertencias sheet.
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            Try
                rehacerHoja("Advertencias")       ' Borra todos las advertencias que pudiese haber en el Excel
                cn_ole.Close()
            Catch exx As Exception
                MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + exx.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")           ' vbCritical
                cn_ole.Close()
                Exit Sub
            End Try
        End Try

        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un Error al obtener los registros de profesores almacenados en la base de datos asociada a su licencia. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")                                    'vbCritical
            Exit Sub
        End Try
        Try
            da_ole.Fill(data_ole)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de profesores presentes en el archivo indicado. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")                  'vbCritical
            Exit Sub
        End Try

        ' Every branch of the loop adds 1 per row, so Value ends equal to Maximum. For example, 40
        ' rows in the sheet means 40 steps.
        barracarga.Maximum = data_ole.Rows.Count ' Se establece el máximo de la barra de progreso ✓
        ' ________________
        ' Se obtiene el próximo valor autoincremental ;)
        Try
            cn.Open()
            ' This conversion relies on implicit typing, because ExecuteScalar returns an Object.
            seed = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al consultar los valores autoincrementales de los registros de profesores. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")            ' vbCritical
            cn.Close()
            Exit Sub
        End Try
        ' ______________________
        data.Columns("Nombre").Unique = True ' Para crear el índice y evitar nombre duplicados ;)
        ' Iniciar Carga de Nuevos Registros
        data.Columns("IdCurso").AutoIncrement = True
        ' IdCurso auto-increments from the server's next value so the rows added here get ids. The
        ' insert command sends only Nombre and IdGrado, so the database assigns the ids it stores.
        data.Columns("IdCurso").AutoIncrementSeed = seed
        data.Columns("IdCurso").AutoIncrementStep = 1
        d = 0
        For Each drow As DataRow In data_ole.Rows
            ' Empty cells come back as DBNull. Cells holding only spaces are caught by the inner
            ' check, and both cases are logged as "Curso en blanco".
            If Not IsDBNull(drow("Curso")) AndAlso Not IsNothing(drow("Curso")) Then
                If Not (Trim(drow("Curso").ToString).Length = 0) Then
                    Try
                        ' Values go in by position, so the Cursos table must list IdCurso, Nombre
                        ' and IdGrado first. A name that already exists in the database, or
                        ' earlier in the file, breaks the Unique constraint on Nombre and lands in
                        ' the catch below as a warning.
                        data.Rows.Add(Nothing, drow("Curso"), drow("Id Grado"), Nothing) ' Agrega los datos dejados por el usuario en el Excel y los nulos correspondientes a los campos restantes para el main
                        ' También se incluye el Id de Grado cargado en las 2 tablas ;)
                        code += 1
                    Catch ex As Exception
                        d += 1
                        cmd_ole.Parameters.Clear()
                        ' OleDb parameters bind by position to the "?" marks, so the names are
                        ' ignored and the add order must match the column list.
                        If TypeOf ex Is ConstraintException Then
                            cmd_ole.CommandText = "INSERT INTO [Advertencias]([Curso],[Grado],[Id Grado],[Descripción]) VALUES (?,?,?,'Curso ya ingresado')"
                        Else
                            cmd_ole.CommandText = "INSERT INTO [Errores]([Curso],[Grado],[Id Grado],[Descripción]) VALUES (?,?,?,'Datos del curso no válidos')"
                        End If
                        cmd_ole.Parameters.AddWithValue("@Curso", drow("Curso").ToString)
                        cmd_ole.Parameters.AddWithValue("@Grado", drow("Grado").ToString)
                        cmd_ole.Parameters.AddWithValue("@IdGrado", drow("Id Grado"))
                        Try
                            ' The Excel connection is closed after the sheets are prepared, so
                            ' each logged row opens and closes it.
                            cn_ole.Open()
                            cmd_ole.ExecuteNonQuery()
                            cn_ole.Close()
                        Catch exx As Exception
                            MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + exx.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")            ' vbCritical
                            cn_ole.Close()
                            Exit Sub
                        End Try
                        cex += 1
                        barracarga.Value += 1 ' Aumenta el valor de la barra de progreso en 1 ✓
                        ' This skips the increment after the Try, so each row moves the bar
                        ' exactly once.
                        Continue For
                    End Try
                    barracarga.Value += 1 ' Aumenta el valor de la barra de progreso en 1 ✓
                Else ' Si el nombre del curso solo tiene espacios, se omite el registro y se informa al administrador ✓
                    d += 1
                    cmd_ole.Parameters.Clear()
                    cmd_ole.CommandText = "INSERT INTO [Errores]([Curso],[Grado],[Id Grado],[Descripción]) VALUES (?,?,?,'Curso en blanco')"
                    cmd_ole.Parameters.AddWithValue("@Curso", drow("Curso").ToString)
                    cmd_ole.Parameters.AddWithValue("@Grado", drow("Grado").ToString)
                    cmd_ole.Parameters.AddWithValue("@IdGrado", drow("Id Grado"))
                    Try
                        cn_ole.Open()
                        cmd_ole.ExecuteNonQuery()
                        cn_ole.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")            ' vbCritical
                        cn_ole.Close()
                        Exit Sub
                    End Try
                    cex += 1
                    barracarga.Value += 1 ' Aumenta el valor de la barra de progreso en 1 ✓
                End If
            Else ' Si no hay nombre para el curso, se omite el registro y se informa al administrador ✓
                d += 1
                cmd_ole.Parameters.Clear()
                cmd_ole.CommandText = "INSERT INTO [Errores]([Curso],[Grado],[Id Grado],[Descripción]) VALUES (?,?,?,'Curso en blanco')"
                cmd_ole.Parameters.AddWithValue("@Curso", drow("Curso").ToString)
                cmd_ole.Parameters.AddWithValue("@Grado", drow("Grado").ToString)
                cmd_ole.Parameters.AddWithValue("@IdGrado", drow("Id Grado"))
                Try
                    cn_ole.Open()
                    cmd_ole.ExecuteNonQuery()
                    cn_ole.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical, "Error")            ' vbCritical
                    cn_ole.Close()
                    Exit Sub
                End Try
                cex += 1
                barracarga.Value += 1 ' Aumenta el valor de la barra de progreso en 1 ✓
            End If
        Next
        cmd_ole.Parameters.Clear()

        Try
            ' Only rows added in the loop are in the Added state, so rows loaded by Fill are not
            ' inserted again.
            da.Update(data)
        Catch ex As Exception
            MsgBox(ErrorToString())
            Dim pendientes As Integer = data.Select("", "", DataViewRowState.Added).Length
            code -= pendientes
            cac += pendientes
        End Try
        MsgBox("Cursos ingresados correctamente: " + code.ToString + vbLf + "Mal ingresados al Excel : " + cex.ToString + vbLf + "Otros Problemas: " + cac.ToString, MsgBoxStyle.OkOnly, "")

    End Sub


End Class
