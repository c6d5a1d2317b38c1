' Creates a survey with its question layout and topic names, and reads back the stored results of
' its respondents. Both methods reuse the class's shared connection `cn` and command `cmd`,
' resetting the connection string and parameters on each call, so two calls must not run at the
' same time. `addEncuesta` writes in a fixed order: the survey row, the optional PDF, one
' distribution row per question, then one name row per topic. A failed step shows a message box
' and stops, and rows written before it are not undone here.
Partial Public Class ConexionDB

    Public Shared Sub addEncuesta(rutacn As String, nombre As String, temas As Integer, preguntas As Integer,
                           fecha As Date, tipos As DataTable, Opcion As Integer, PDF As Byte())
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim idEncuesta As Long
        ' The new survey's id is read in the same batch as the insert.
        cmd.CommandText = "INSERT INTO Encuestas(Nombre, Temas, Preguntas, Fecha, Opcion) VALUES(@nombre, @temas, @preguntas, @fecha, @Opcion); SELECT LAST_INSERT_ID()"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@temas", temas)
        cmd.Parameters.AddWithValue("@preguntas", preguntas)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        cmd.Parameters.AddWithValue("@Opcion", Opcion)
        Try
            cn.Open()
            ' `ExecuteScalar` returns the value of the batch's `SELECT LAST_INSERT_ID()`, which
            ' becomes the id used by every later statement in this method.
            idEncuesta = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la encuesta. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
        ' The PDF is stored by a separate UPDATE, and only when a byte array is passed. With
        ' `Nothing`, this step is skipped.
        If Not IsNothing(PDF) Then
            cmd.CommandText = "UPDATE Encuestas SET PDF = @PDF WHERE IdEncuesta = @ID;"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PDF", PDF)
            cmd.Parameters.AddWithValue("@ID", idEncuesta)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la encuesta. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        End If
        ' Question numbers continue across topics rather than restarting. For example, `tipos`
        ' rows with `Preguntas` of 3 and 2 give questions 1–3 to the first topic and 4–5 to the
        ' second.
        Dim idpregunta As Integer = 1
        cmd.CommandText = "INSERT INTO DistribucionEncuesta(IdEncuesta, Tema, Pregunta, IdTipo) VALUES (@id, @tema, @pregunta, @tipo)"
        cmd.Parameters.Clear()
        ' The parameters are created once with placeholder values, and only their values change
        ' inside the loops. `@id` stays fixed to the new survey's id.
        cmd.Parameters.AddWithValue("@id", 0)
        cmd.Parameters.AddWithValue("@tema", 0)
        cmd.Parameters.AddWithValue("@pregunta", 0)
        cmd.Parameters.AddWithValue("@tipo", 0)
        cmd.Parameters("@id").Value = idEncuesta
        For Each dr As DataRow In tipos.Rows
            cmd.Parameters("@tema").Value = dr("Tema")
            cmd.Parameters("@tipo").Value = dr("Tipo")
            Dim preg As Integer = dr("Preguntas")
            ' A row whose `Preguntas` is 0 or less adds no questions for its topic.
            For p As Integer = 1 To preg
                cmd.Parameters("@pregunta").Value = idpregunta
                Try
                    ' The connection is opened and closed around each single insert.
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear la encuesta. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
                idpregunta += 1
            Next
        Next
        ' A second pass over the same `tipos` rows stores each topic's `Nombre` as its statement
        ' text.
        cmd.CommandText = "INSERT INTO TemasEncPers(IdEncuesta, Tema, Enunciado) VALUES (@id, @tema, @Enunciado)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", 0)
        cmd.Parameters.AddWithValue("@tema", 0)
        cmd.Parameters.AddWithValue("@Enunciado", "")
        cmd.Parameters("@id").Value = idEncuesta
        For Each dr As DataRow In tipos.Rows
            cmd.Parameters("@tema").Value = dr("Tema")
            cmd.Parameters("@Enunciado").Value = dr("Nombre")
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar nombre del tema. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    Public Shared Function getEncuestados(rutacn As String, id As Long) As DataTable
        getEncuestados = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT * FROM ResultadosEncuesta WHERE IdEncuesta = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            ' `Fill` opens the connection itself if it is closed. If it fails, a message is shown
            ' and the caller still receives the table, empty or partly filled.
            da.Fill(getEncuestados)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener las respuestas de los encuestados. Error: " & ErrorToString)
        End Try
    End Function
End Class
