' Two import routines move spreadsheet data into a MySQL database through connection, command,
' adapter and Excel objects held at class level (cn, cmd, da, cn_ole, cmd_ole, da_ole, exapp,
' exbook, exsheet). importarMails drives Excel itself: it checks each row's RUT with verRut,
' updates Mail for students that already exist, and marks every processed row in the workbook with
' a colour and a note. importarProfesoresLocal reads the sheet through OLE DB and stages new
' professors in a DataTable that rejects repeated RUTs. It logs rejected rows to Errores and
' Advertencias sheets and saves all additions with one adapter Update. Both advance a progress bar
' and end with a summary message, or show an error and return early.
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Partial Public Class CargaBase

    ''' <summary>
    ''' Uses column A for the RUT, C as the end-of-data marker, D for the mail and E for notes
    ''' written back into the sheet.
    ''' </summary>
    Public Shared Sub importarMails(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar)
        Dim actualizados As Integer = 0
        Dim ok As Integer = 0
        Dim error_in As Integer = 0
        Dim error_not As Integer = 0
        Dim rutbien As Integer = 0
        ' Starts a new Excel instance, so the workbook just opened is the first one in its
        ' collection.
        exapp = New Microsoft.Office.Interop.Excel.Application
        exapp.Workbooks.Open(rutaexcel)
        exbook = exapp.Workbooks.Item(1)
        exsheet = exbook.Worksheets(1)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' Row 1 is a header, so 11 used rows give a maximum of 10, and each row handled below adds
        ' 1.
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        barracarga.Value = 0
        With exsheet.Cells
            ' A blank A1 gets the "RUT" label, which is saved with the rest of the workbook.
            If .Range("A1").Value Is Nothing Then
                .Range("A1").Value = "RUT"
            End If
            ' Stops at the first row whose column C is empty, so rows after a gap are not read and
            ' the bar may not reach its maximum.
            For i = 2 To exsheet.UsedRange.Rows.Count
                If .Range("C" & i.ToString()).Value Is Nothing Then
                    Exit For
                End If
                Try
                    ' Any exception while reading or checking the RUT ends the import with an
                    ' error message.
                    If Not verRut(.Range("A" & i.ToString()).Value.ToString) Then
                        barracarga.Value += 1
                        ' In Excel's default palette, index 3 marks the row red, 4 green and 6
                        ' yellow.
                        .Range("A" & i.ToString(), "D" & i.ToString()).Interior.ColorIndex = 3
                        .Range("E" & i.ToString(), "E" & i.ToString()).Value = "RUT no válido."
                        error_in += 1
                        Continue For
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    exapp.Quit() : cerrarExcel()
                    Return
                End Try
                Dim x As Integer
                ' The count is above zero when a student with this RUT already exists.
                cmd.CommandText = "SELECT COUNT(*) FROM Alumnos WHERE Rut = @Rut"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Rut", .Range("A" & i.ToString()).Value.ToString())
                ' Opens and closes the connection around each command. On a database error Excel
                ' is shut down without saving, so marks made on earlier rows are lost.
                Try : cn.Open() : x = cmd.ExecuteScalar : cn.Close() : Catch ex As MySqlException
                    MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close() : exapp.Quit() : cerrarExcel()
                    Return
                End Try
                If x > 0 Then
                    cmd.CommandText = "UPDATE Alumnos SET Mail = @Mail WHERE Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Rut", .Range("A" & i.ToString()).Value.ToString())
                    ' Convert.ToString turns an empty D cell into an empty string rather than
                    ' failing.
                    cmd.Parameters.AddWithValue("@Mail", Convert.ToString(.Range("D" & i.ToString()).Value))
                    ' x is reused for the affected-row count, but the row is counted as updated
                    ' regardless of that value.
                    Try : cn.Open() : x = cmd.ExecuteNonQuery : cn.Close() : Catch ex As MySqlException
                        MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close() : exapp.Quit() : cerrarExcel()
                        Return
                    End Try
                    barracarga.Value += 1
                    .Range("A" & i.ToString(), "D" & i.ToString()).Interior.ColorIndex = 4
                    actualizados += 1
                Else
                    ' A valid RUT that is not in Alumnos is marked yellow and counted in
                    ' error_not, which the summary reports as badly entered in the Excel.
                    barracarga.Value += 1
                    .Range("A" & i.ToString(), "D" & i.ToString()).Interior.ColorIndex = 6
                    .Range("E" & i.ToString(), "E" & i.ToString()).Value = "Alumno no existente en la base de datos"
                    error_not += 1
                End If
            Next
        End With
        ' Reached only when the loop finishes; it writes the colours and notes back into the
        ' source file.
        exbook.Save()
        exapp.Quit()
        cerrarExcel()
        MsgBox("Correos ingresados correctamente: " & actualizados.ToString() & vbLf & _
                "Mal ingresados al Excel : " & error_not.ToString() & vbLf & "Otros Problemas: " & error_in.ToString(), MsgBoxStyle.OkOnly, "")
    End Sub

    ''' <summary>
    ''' Reads the Profesores sheet, whose first row must hold the column names Nombre, Rut and
    ''' Correo.
    ''' </summary>
    Public Shared Sub importarProfesoresLocal(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar)
        data = New DataTable
        data_ole = New DataTable
        Dim ok As Integer = 0
        Dim up As Integer = 0
        Dim error_in As Integer = 0
        cn.ConnectionString = rutacn
        da.SelectCommand = New MySqlCommand("SELECT * FROM Profesores", cn)
        ' The insert sends only Nombre and Rut, taken from the DataTable columns of those names,
        ' so the database assigns its own IdProfesor.
        da.InsertCommand = New MySqlCommand("INSERT INTO Profesores(Nombre,Rut) VALUES (@Nombre,@Rut)", cn)
        da.InsertCommand.Parameters.Add("@Nombre", MySqlDbType.VarChar, 200, "Nombre")
        da.InsertCommand.Parameters.Add("@Rut", MySqlDbType.VarChar, 10, "Rut")
        ' The ACE provider treats the workbook as a database: HDR=Yes turns the first row into
        ' column names, and the sheet Profesores is read as the table [Profesores$].
        cn_ole.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" & rutaexcel & "';Extended Properties='Excel 12.0 Xml;HDR=Yes'"
        da_ole.SelectCommand = New OleDbCommand("SELECT * FROM [Profesores$]", cn_ole)
        cmd.Connection = cn
        ' Reads the next auto_increment value of Profesores in the current schema; it later seeds
        ' the local ids.
        cmd.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Profesores'"
        cmd_ole.Connection = cn_ole
        ' A CREATE TABLE sent through ACE adds a sheet with these four headers.
        cmd_ole.CommandText = "CREATE TABLE [Errores]([Nombre] Char(200),[Rut] Char(10),[Correo] Char(100),[Descripción] Char(255))"
        Try : cn_ole.Open() : Catch ex As Exception
            MsgBox("Se produjo un error al leer el Excel entregado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
            Return
        End Try
        ' If the sheet cannot be created, rehacerHoja("Errores") is called instead. If that also
        ' fails, the import stops.
        Try : cmd_ole.ExecuteNonQuery() : cn_ole.Close() : Catch ex As Exception
            Try
                rehacerHoja("Errores") : cn_ole.Close()
            Catch ex2 As Exception
                MsgBox("Se produjo un error al leer el Excel entregado. Error: " & ErrorToString() & " (" & ex2.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                cn_ole.Close() : Return
            End Try
        End Try
        cmd_ole.CommandText = "CREATE TABLE [Advertencias]([Nombre] Char(200),[Rut] Char(10),[Correo] Char(100),[Descripción] Char(255))"
        Try : cn_ole.Open() : Catch ex As Exception
            MsgBox("Se produjo un error al leer el Excel entregado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
            Return
        End Try
        ' Unlike Errores, a failure of rehacerHoja here is not caught inside this method.
        Try : cmd_ole.ExecuteNonQuery() : cn_ole.Close() : Catch ex As Exception
            rehacerHoja("Advertencias") : cn_ole.Close()
        End Try
        Try : da.Fill(data) : Catch ex As Exception
            MsgBox("Se produjo un Error al obtener los registros de profesores almacenados en la base de datos asociada a su licencia. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Return
        End Try
        Try : da_ole.Fill(data_ole) : Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de profesores presentes en el archivo indicado. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            Return
        End Try
        ' Each sheet row takes exactly one branch below, and each branch adds 1, so a full run
        ' fills the bar.
        barracarga.Maximum = data_ole.Rows.Count
        Try : cn.Open() : seed = cmd.ExecuteScalar() : cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al consultar los valores autoincrementales de los registros de profesores. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            cn.Close() : Return
        End Try
        ' With Rut unique, Rows.Add throws for a RUT already in the database or repeated earlier
        ' in the sheet. The catch further down logs that row as previously entered.
        data.Columns("Rut").Unique = True
        data.Columns("IdProfesor").AutoIncrement = True
        ' For example, an auto_increment of 42 gives the first added row IdProfesor 42 and the
        ' next 43. These ids stay local, because the insert does not send them.
        data.Columns("IdProfesor").AutoIncrementSeed = seed
        data.Columns("IdProfesor").AutoIncrementStep = 1
        Dim contador As Long = 0
        For Each fila As DataRow In data_ole.Rows
            If Not verRut(fila("Rut").ToString()) Then
                ' OLE DB binds the ? markers by position, so the parameter names are ignored and
                ' their order must stay Nombre, Rut, Correo.
                cmd_ole.CommandText = "INSERT INTO [Errores]([Nombre],[Rut],[Correo],[Descripción]) VALUES (?,?,?,'RUT no válido')"
                cmd_ole.Parameters.Clear()
                cmd_ole.Parameters.AddWithValue("@Nombre", fila("Nombre").ToString())
                cmd_ole.Parameters.AddWithValue("@Rut", fila("Rut").ToString())
                cmd_ole.Parameters.AddWithValue("@Correo", fila("Correo").ToString())
                Try : cn_ole.Open() : cmd_ole.ExecuteNonQuery() : cn_ole.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                    cn_ole.Close() : Return
                End Try
                error_in += 1 : barracarga.Value += 1
            Else
                ' The name must be neither null nor blank after trimming.
                If (Not IsDBNull(fila("Nombre")) AndAlso Not IsNothing(fila("Nombre"))) AndAlso Not (Trim(fila("Nombre").ToString()).Length = 0) Then
                    Try
                        ' Values are matched by position to the columns SELECT * returned, and
                        ' Nothing in the auto-increment column lets the table assign the id.
                        data.Rows.Add(Nothing, fila("Nombre"), fila("Rut"), Nothing, Nothing)
                        ok += 1
                    Catch ex As Exception
                        ' Any exception from Rows.Add, not only a repeated RUT, is logged here as
                        ' an already entered professor.
                        cmd_ole.CommandText = "INSERT INTO [Advertencias]([Nombre],[Rut],[Correo],[Descripción]) VALUES (?,?,?,'Profesor previamente ingresado')"
                        cmd_ole.Parameters.Clear()
                        cmd_ole.Parameters.AddWithValue("@Nombre", fila("Nombre").ToString())
                        cmd_ole.Parameters.AddWithValue("@Rut", fila("Rut").ToString())
                        cmd_ole.Parameters.AddWithValue("@Correo", fila("Correo").ToString())
                        Try : cn_ole.Open() : cmd_ole.ExecuteNonQuery() : cn_ole.Close()
                        Catch ex2 As Exception
                            MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " & ErrorToString() & " (" & ex2.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                            cn_ole.Close() : Return
                        End Try
                        ' Counted in up, which the summary reports as badly entered in the Excel.
                        up += 1
                    End Try
                    barracarga.Value += 1
                Else
                    ' The RUT is valid but the name is empty, so the row goes to Errores and is
                    ' not staged.
                    cmd_ole.CommandText = "INSERT INTO [Errores]([Nombre],[Rut],[Correo],[Descripción]) VALUES (?,?,?,'Nombre en blanco')"
                    cmd_ole.Parameters.Clear()
                    cmd_ole.Parameters.AddWithValue("@Nombre", fila("Nombre").ToString())
                    cmd_ole.Parameters.AddWithValue("@Rut", fila("Rut").ToString())
                    cmd_ole.Parameters.AddWithValue("@Correo", fila("Correo").ToString())
                    Try : cn_ole.Open() : cmd_ole.ExecuteNonQuery() : cn_ole.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
                        cn_ole.Close() : Return
                    End Try
                    error_in += 1 : barracarga.Value += 1
                End If
            End If
        Next
        ' Only rows added in the loop have the Added state, and InsertCommand is the only write
        ' command set, so just those rows are sent. The Errores and Advertencias entries already
        ' written stay even if this step fails.
        Try : da.Update(data) : Catch ex As Exception
            MsgBox("Se produjo un error al guardar los profesores en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
            MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
            Return
        End Try
        ' ok counts staged professors and up counts rows logged to Advertencias. error_in counts
        ' rows logged to Errores.
        MsgBox("Profesores ingresados correctamente: " & ok.ToString() & vbLf & _
            "Mal ingresados al Excel : " & up.ToString() & vbLf & "Otros Problemas: " & error_in.ToString(), MsgBoxStyle.OkOnly, "")
    End Sub

End Class
