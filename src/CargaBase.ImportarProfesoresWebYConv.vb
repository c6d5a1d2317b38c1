Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class CargaBase


    ''' <summary>
    ''' Loads teachers from the Profesores sheet into three tables. They go into the local
    ''' Profesores table, into the global Profesores table (Rut, Correo and a generated Pass) and
    ''' into RelProfClien, which links the global id to IdClien. Rows with a bad RUT, a blank name
    ''' or an email held by another RUT go to the Errores sheet, and local duplicates go to
    ''' Advertencias. All database writes wait until the end.
    ''' </summary>
    Public Shared Sub importarProfesoresWeb(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal IdClien As Long)
        data = New DataTable()
        data2_main = New DataTable
        data_main = New DataTable
        data_ole = New DataTable
        ' errFormato counts rows accepted into the local table, and the final message reports it
        ' as the correctly entered count. advExistenc counts local duplicates and advOtros counts
        ' rows sent to Errores.
        Dim errFormato As Integer = 0
        Dim advExistenc As Integer = 0
        Dim advOtros As Integer = 0

        cn.ConnectionString = rutacn
        da.SelectCommand = New MySqlCommand("SELECT * FROM Profesores", cn)
        da.InsertCommand = New MySqlCommand("INSERT INTO Profesores(Nombre,Rut) VALUES (@Nombre,@Rut)", cn)
        da.InsertCommand.Parameters.Add("@Nombre", MySqlDbType.VarString, 200, "Nombre")
        da.InsertCommand.Parameters.Add("@Rut", MySqlDbType.VarString, 10, "Rut")

        da_main.SelectCommand = New MySqlCommand("SELECT * FROM Profesores", cn_main)
        da_main.InsertCommand = New MySqlCommand("INSERT INTO Profesores(Rut,Correo,Pass) VALUES (@Rut,@Correo,@Pass)", cn_main)
        da_main.InsertCommand.Parameters.Add("@Rut", MySqlDbType.VarString, 10, "Rut")
        da_main.InsertCommand.Parameters.Add("@Correo", MySqlDbType.VarString, 100, "Correo")
        da_main.InsertCommand.Parameters.Add("@Pass", MySqlDbType.VarString, 20, "Pass")

        da2_main.SelectCommand = New MySqlCommand("SELECT * FROM RelProfClien", cn_main)
        da2_main.InsertCommand = New MySqlCommand("INSERT INTO RelProfClien(IdProfesor,IdCliente) VALUES (@IdProfesor,@IdCliente)", cn_main)
        da2_main.InsertCommand.Parameters.Add("@IdProfesor", MySqlDbType.Int64, 20, "IdProfesor")
        da2_main.InsertCommand.Parameters.Add("@IdCliente", MySqlDbType.Int64, 20, "IdCliente")

        ' With HDR=Yes the first sheet row holds the headers, so the sheet must be named
        ' Profesores and have Nombre, Rut and Correo columns.
        cn_ole.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" + rutaexcel + "';" + "Extended Properties='Excel 12.0 Xml;HDR=Yes'"
        da_ole.SelectCommand = New OleDbCommand("SELECT * FROM [Profesores$]", cn_ole)
        cmd.Connection = cn
        ' The same query runs on both connections. DATABASE() resolves to each connection's own
        ' schema, so seed and seed_main are read separately.
        cmd.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Profesores'"
        cmd_main.Connection = cn_main
        cmd_main.CommandText = "SELECT `auto_increment` FROM INFORMATION_SCHEMA.TABLES WHERE table_schema = DATABASE() AND table_name = 'Profesores'"
        cmd_ole.Connection = cn_ole
        cmd_ole.CommandText = "CREATE TABLE [Errores]([Nombre] Char(200),[Rut] Char(10),[Correo] Char(100),[Descripción] Char(255))"
        ' Only a failure to open the file ends the import. If the CREATE TABLE fails because the
        ' sheet already exists, the outer catch empties it with rehacerHoja, so each run starts
        ' with no earlier rows.
        Try
            Try
                cn_ole.Open()
            Catch ex As Exception
                MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
                Exit Sub
            End Try
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            rehacerHoja("Errores")
            cn_ole.Close()
        End Try

        cmd_ole.CommandText = "CREATE TABLE [Advertencias]([Nombre] Char(200),[Rut] Char(10),[Correo] Char(100),[Descripción] Char(255))"
        Try
            Try
                cn_ole.Open()
            Catch ex As Exception
                MsgBox("Se produjo un error al leer el Excel entregado. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                MsgBox("Carga finalizada sin éxito", MsgBoxStyle.Information, "Error")
                Exit Sub
            End Try
            cmd_ole.ExecuteNonQuery()
            cn_ole.Close()
        Catch ex As Exception
            rehacerHoja("Advertencias")
            cn_ole.Close()
        End Try

        ' These fills must finish before the loop adds rows. The Unique checks below can only
        ' catch a clash with rows already loaded into the DataTables.
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un Error al obtener los registros de profesores almacenados en la base de datos asociada a su licencia. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End Try

        Try
            da_main.Fill(data_main)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de profesores almacenados en la base de datos global. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End Try

        Try
            da2_main.Fill(data2_main)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de profesores almacenados en la base de datos global. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End Try

        Try
            da_ole.Fill(data_ole)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los registros de profesores presentes en el archivo indicado. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Exit Sub
        End Try

        barracarga.Maximum = data_ole.Rows.Count

        ' Both seeds are read before any row is added, because the local ids handed out below
        ' start from them.
        Try
            cn.Open()
            seed = cmd.ExecuteScalar()
            cn.Close()

            cn_main.Open()
            seed_main = cmd_main.ExecuteScalar()
            cn_main.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al consultar los valores autoincrementales de los registros de profesores. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            cn_main.Close()
            Exit Sub
        End Try

        ' A Rut already in the local table, or seen earlier in the sheet, makes data.Rows.Add
        ' throw. The catch on that add records it in Advertencias.
        data.Columns("Rut").Unique = True
        data.Columns("IdProfesor").AutoIncrement = True
        data.Columns("IdProfesor").AutoIncrementSeed = seed
        data.Columns("IdProfesor").AutoIncrementStep = 1

        ' In the global table the email is the unique key, not the Rut. A repeated Correo makes
        ' Rows.Add throw, and the catch then works out whether it is the same teacher or a clash.
        data_main.Columns("Correo").Unique = True
        data_main.Columns("IdProfesor").AutoIncrement = True
        data_main.Columns("IdProfesor").AutoIncrementSeed = seed_main
        data_main.Columns("IdProfesor").AutoIncrementStep = 1

        ' d counts rows that data_main.Rows.Add rejected. It is subtracted from the IdProfesor of
        ' the next row that is added successfully.
        Dim d As Long = 0

        For Each f As DataRow In data_ole.Rows()
            If Not Funciones.verRut(f.Item("Rut").ToString) Then
                ' Unlike the local import, values are written as SQL literals. textoSql doubles
                ' each single quote, so a name such as O'Neil stays inside its literal.
                cmd_ole.CommandText = "INSERT INTO [Errores]([Nombre],[Rut],[Correo],[Descripción]) VALUES ('" + textoSql(f.Item("Nombre")) + "','" + textoSql(f.Item("Rut")) + "','" + textoSql(f.Item("Correo")) + "','RUT no válido')"
                Try
                    cn_ole.Open()
                    cmd_ole.ExecuteNonQuery()
                    cn_ole.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn_ole.Close()
                    Exit Sub
                End Try
                advOtros += 1
                barracarga.Value += 1
                Continue For
            End If

            ' The Then branch is empty on purpose, so a valid name falls through to the steps
            ' below. A name that is missing, or made only of spaces, is logged and the row is
            ' skipped.
            If Not IsDBNull(f.Item("Nombre")) AndAlso Not IsNothing(f.Item("Nombre")) AndAlso Not Trim(f.Item("Nombre").ToString).Length = 0 Then

            Else
                cmd_ole.CommandText = "INSERT INTO [Errores]([Nombre],[Rut],[Correo],[Descripción]) VALUES ('" + textoSql(f.Item("Nombre")) + "','" + textoSql(f.Item("Rut")) + "','" + textoSql(f.Item("Correo")) + "','Nombre en blanco')"
                Try
                    cn_ole.Open()
                    cmd_ole.ExecuteNonQuery()
                    cn_ole.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn_ole.Close()
                    Exit Sub
                End Try
                advOtros += 1
                barracarga.Value += 1
                Continue For
            End If

            If Not IsDBNull(f.Item("Correo")) AndAlso Not IsNothing(f.Item("Correo")) AndAlso Not Trim(f.Item("Correo").ToString).Length = 0 Then
                If f.Item("Correo").ToString.IndexOf("@") < 0 Then
                    f.Item("Correo") = f.Item("Rut").ToString + "@docentes.example"
                End If
            Else
                f.Item("Correo") = f.Item("Rut").ToString + "@docentes.example"
            End If

            Dim id_main As Long

            Try
                ' Values are placed by column position: IdProfesor (Nothing, so it is
                ' auto-numbered), Rut, Correo, and a 10-character Pass from generaClave. The order
                ' must match the global Profesores columns read by SELECT *.
                data_main.Rows.Add(Nothing, f.Item("Rut"), f.Item("Correo"), CargaBase.generaClave(10))
                ' For example, with seed_main 200 and one rejected row before it, a row given
                ' IdProfesor 202 gets id_main 201.
                id_main = CLng(data_main.AsEnumerable()(data_main.Rows.Count - 1)("IdProfesor")) - d
            Catch ex As Exception
                d += 1
                ' If the email is already present under a different Rut, the row is logged as
                ' "Correo asociado a otro RUT" and skipped. If the Correo and Rut pair already
                ' exists, the teacher is reused and only a client link may be added.
                If data_main.Select("Correo = '" + textoSql(f.Item("Correo")) + "'").Length > 0 Then
                    If data_main.Select("Correo = '" + textoSql(f.Item("Correo")) + "' AND Rut = '" + textoSql(f.Item("Rut")) + "'").Length = 0 Then
                        cmd_ole.CommandText = "INSERT INTO [Errores]([Nombre],[Rut],[Correo],[Descripción]) VALUES ('" + textoSql(f.Item("Nombre")) + "','" + textoSql(f.Item("Rut")) + "','" + textoSql(f.Item("Correo")) + "','Correo asociado a otro RUT')"
                        Try
                            cn_ole.Open()
                            cmd_ole.ExecuteNonQuery()
                            cn_ole.Close()
                        Catch ex2 As Exception
                            MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex2.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                            cn_ole.Close()
                            Exit Sub
                        End Try
                        advOtros += 1
                        barracarga.Value += 1
                        Continue For
                    End If
                End If
                Dim filaMain As DataRow = data_main.Select("Rut = '" + textoSql(f.Item("Rut")) + "'")(0)
                ' A teacher added earlier in this run has no database id yet. Its id is seed_main
                ' plus the number of added rows with a smaller local IdProfesor. For example, with
                ' seed_main 200 and two such rows, id_main is 202. A row loaded from the database
                ' keeps its stored id.
                If filaMain.RowState = DataRowState.Added Then
                    id_main = CLng(seed_main) + data_main.Select("IdProfesor < " & filaMain("IdProfesor").ToString, "", DataViewRowState.Added).Length
                Else
                    id_main = filaMain("IdProfesor")
                End If
            Finally
                ' Finally runs on every path out of this Try, including the Continue For above. A
                ' (teacher, client) pair is linked only once, checked against both the stored
                ' links and the links added in this run.
                If id_main > 0 Then
                    If _
                        data2_main.Select("IdProfesor = '" & id_main.ToString & "' AND IdCliente = '" & IdClien.ToString & "'").Length = 0 _
                        Then
                        data2_main.Rows.Add(id_main, IdClien)
                    End If
                End If
            End Try

            ' The global row and the client link are kept even when the local insert below turns
            ' out to be a duplicate.
            Try
                data.Rows.Add(Nothing, f.Item("Nombre"), f.Item("Rut"), Nothing, Nothing)
                errFormato += 1
            Catch ex As Exception
                cmd_ole.CommandText = "INSERT INTO [Advertencias]([Nombre],[Rut],[Correo],[Descripción]) VALUES ('" + textoSql(f.Item("Nombre")) + "','" + textoSql(f.Item("Rut")) + "','" + textoSql(f.Item("Correo")) + "','Profesor previamente ingresado')"
                Try
                    cn_ole.Open()
                    cmd_ole.ExecuteNonQuery()
                    cn_ole.Close()
                Catch ex2 As Exception
                    MsgBox("Se produjo un error al registrar una contradicción en los datos. Error: " + ErrorToString() + " (" + ex2.GetType().ToString() + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn_ole.Close()
                    Exit Sub
                End Try
                advExistenc += 1
            End Try
            barracarga.Value += 1
        Next f

        ' Each connection has its own transaction, and the insert commands are bound to it. If any
        ' Update fails before the commits, both transactions are rolled back. Each rollback has
        ' its own empty catch, so a failing rollback does not stop the other.
        Dim tr_main As MySqlTransaction = Nothing
        Dim tr As MySqlTransaction = Nothing
        Try
            cn_main.Open()
            tr_main = cn_main.BeginTransaction()
            da_main.InsertCommand.Transaction = tr_main
            da2_main.InsertCommand.Transaction = tr_main
            cn.Open()
            tr = cn.BeginTransaction()
            da.InsertCommand.Transaction = tr
            ' Global teachers are inserted first, then the links that carry their ids, then the
            ' local teachers. Only rows added in the loop go through the InsertCommands.
            da_main.Update(data_main)
            da2_main.Update(data2_main)
            da.Update(data)
            tr_main.Commit()
            tr.Commit()
        Catch ex As Exception
            MsgBox(ErrorToString())
            Try
                If tr_main IsNot Nothing Then tr_main.Rollback()
            Catch
            End Try
            Try
                If tr IsNot Nothing Then tr.Rollback()
            Catch
            End Try
            Exit Sub
        Finally
            cn_main.Close()
            cn.Close()
        End Try

        MsgBox("Profesores ingresados correctamente: " + errFormato.ToString + Chr(10) + "Mal ingresados al Excel : " + advExistenc.ToString + Chr(10) + "Otros Problemas: " + advOtros.ToString, MsgBoxStyle.OkOnly, "")
    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal. A DBNull value
    ''' becomes an empty string, and valor must not be Nothing.
    ''' </summary>
    Private Shared Function textoSql(ByVal valor As Object) As String
        Return valor.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds a random string of largo characters. Each character is a digit, an uppercase letter
    ''' or a lowercase letter, chosen at random. The upper bounds are exclusive, so 48–57, 65–90 and
    ''' 97–122 are the codes used. If largo is 0, the result is an empty string.
    ''' </summary>
    Public Shared Function generaClave(ByVal largo As Integer) As String
        generaClave = "xxxxxxxxxx"
        Dim temp As String = ""

        For i As Integer = 0 To largo - 1
            Select Case numeroAleatorio(1, 4)
                Case 1 'Números
                    temp += Chr(numeroAleatorio(48, 58))
                Case 2 'Letras Mayus
                    temp += Chr(numeroAleatorio(65, 91))
                Case 3 'Letras no Mayus
                    temp += Chr(numeroAleatorio(97, 123))
                Case Else
                    MsgBox("Error: Valor excede 3")
            End Select
        Next i

        generaClave = temp
    End Function

    ''' <summary>
    ''' Returns a value from minimo up to maximo − 1, using four bytes from the cryptographic
    ''' generator taken modulo the range. maximo must be greater than minimo, or the Mod divides by
    ''' zero. For example, (1, 4) gives a remainder of 0–2, plus 1, so 1–3.
    ''' </summary>
    Private Shared Function numeroAleatorio(ByVal minimo As Integer, ByVal maximo As Integer) As Integer
        Dim bytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return minimo + CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(maximo - minimo))
    End Function

    ''' <summary>
    ''' Imports score conversion tables for the given ensayo, one worksheet per year. Rows 2 onward
    ''' give PC, PS and P from columns A, B and C. A year already stored for this ensayo is skipped
    ''' with a message.
    ''' </summary>
    Public Shared Sub importarConv(ByVal rutacn As String, ByVal rutaexcel As String, ByVal ensayo As Integer)
        exapp = New Excel.Application
        exapp.Workbooks.Open(rutaexcel)
        exbook = exapp.Workbooks(1)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO AnnoPSU(IdEnsayo, Anno, PC, PS, P) VALUES (@ensayo, @año, @pc, @ps, @p)"
        Dim ejsheet As Excel.Worksheet
        Dim ejRange As Excel.Range
        For Each ejsheet In exbook.Worksheets
            exsheet = ejsheet
            ejRange = exsheet.Cells
            Try
                ' Assigning the sheet name to an Integer forces a conversion. A name that is not a
                ' number throws, and that sheet is skipped.
                Dim prueba As Integer = ejsheet.Name
            Catch ex As Exception
                MsgBox("El nombre de la hoja debe ser un número (el año asociado a la tabla). La tabla " + ejsheet.Name + " no será ingresada.", MsgBoxStyle.Critical, "Error de formato")
                Continue For
            End Try

            cmd.CommandText = "SELECT COUNT(*) FROM AnnoPSU WHERE IdEnsayo = @ensayo AND Anno = @año"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", ensayo)
            cmd.Parameters.AddWithValue("@año", ejsheet.Name)

            ' New Integer starts at 0, so existTabla stays 0 unless the count query returns a
            ' value.
            Dim existTabla As New Integer
            Try
                cn.Open()
                existTabla = cmd.ExecuteScalar()
            Catch ex As Exception
                MsgBox("Se produjo un error al importar los datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                exapp.Quit()
                Funciones.cerrarExcel()
                Exit Sub
            End Try

            ' The connection stays open after the count query, so both branches close it.
            If (existTabla > 0) Then
                MsgBox("El año " + ejsheet.Name + " ya fue ingresado. La tabla " + ejsheet.Name + " no será ingresada.", MsgBoxStyle.Critical, "Tabla ingresada")
                cn.Close()
            Else
                cn.Close()
                Dim i As Integer
                ' Row 1 is taken as the header, and every later row in the used range is inserted,
                ' including rows with empty cells.
                Dim tope As Integer = exsheet.UsedRange.Rows.Count
                For i = 2 To tope

                    ' The count query at the top of the sheet loop replaced CommandText, so it is
                    ' set again here. Parameters are cleared so values from the previous row do
                    ' not carry over.
                    cmd.CommandText = "INSERT INTO AnnoPSU(IdEnsayo, Anno, PC, PS, P) VALUES (@ensayo, @año, @pc, @ps, @p)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@ensayo", ensayo)
                    cmd.Parameters.AddWithValue("@año", ejsheet.Name)
                    cmd.Parameters.AddWithValue("@pc", ejRange.Range("A" + i.ToString).Value)
                    cmd.Parameters.AddWithValue("@ps", ejRange.Range("B" + i.ToString).Value)
                    cmd.Parameters.AddWithValue("@p", ejRange.Range("C" + i.ToString).Value)

                    ' Each row is written on its own, with no transaction. A failure ends the
                    ' whole import, and the rows already inserted from earlier sheets and earlier
                    ' rows stay in the table.
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al importar los datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        exapp.Quit()
                        Funciones.cerrarExcel()
                        Exit Sub
                    End Try


                Next i
                ejRange = Nothing
            End If
        Next
        ' Excel is shut down only after every worksheet has been handled.
        exapp.Quit()
        Funciones.cerrarExcel()

    End Sub

End Class
