' Wraps all MySQL reads and writes for graded test sheets, comments, answer types and custom
' surveys. It does so through one connection, one command and one adapter, all shared. Every
' public method first points the connection at the caller's connection string and then rebuilds
' the command text and parameters from scratch, so nothing carries over from an earlier call.
' Reads go through the adapter, which opens and closes the connection itself. Writes open and
' close it around each statement. A failure shows a message box and does not reach the caller,
' which then gets an empty or partly filled table.
Imports MySql.Data.MySqlClient

Public Class ConexionDB2
    ''' <summary>
    ''' The connection, command and adapter are shared by every method, so each call overwrites what
    ''' the previous one set.
    ''' </summary>
    Private Shared cn As New MySqlConnection
    Private Shared cmd As New MySqlCommand
    Private Shared da As New MySqlDataAdapter

    Shared rutamaster = "Server=db.example;Database=main_db;Uid=app_user;Pwd='<password>';"

    ''' <summary>
    ''' Keeps only letters, digits and underscores, because the result is pasted into a table name
    ''' rather than passed as a parameter. For example, "Ab-1;" becomes "Ab1", and Nothing gives no
    ''' suffix at all.
    ''' </summary>
    Private Shared Function sufijoSeguro(ByVal tipo As String) As String
        If tipo Is Nothing Then Return ""
        Return New String(tipo.Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "_"c).ToArray())
    End Function

    ''' <summary>
    ''' Returns the Hoja and Ext columns for one test and one student, read from the HojasAbtas
    ''' table picked by the tipo suffix.
    ''' </summary>
    Public Shared Function loadHojas(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal idal As Long) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds, so 999999 lets a query run for about eleven and a half days
        ' before it is abandoned.
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Hoja, Ext FROM HojasAbtas" + sufijoSeguro(tipo) + " WHERE IdPrueba = @id AND IdAlumno = @idal"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@idal", idal)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Lists the comments of a test together with each student's Rut, sorted by Nro. When datos is
    ''' False, the table gets only its column layout from the source and no rows.
    ''' </summary>
    Public Shared Function loadComentarios(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal datos As Boolean) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.Rut, C.Nro, C.Comentario, C.XIni, C.YIni, C.XFin, C.YFin, C.Hoja, A.IdAlumno FROM Comentarios" + sufijoSeguro(tipo) + " C INNER JOIN Alumnos A ON C.IdAlumno = A.IdAlumno WHERE C.IdPrueba = @id ORDER BY C.Nro"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd

        Try
            If datos Then
                da.Fill(dt)
            Else
                da.FillSchema(dt, SchemaType.Source)
            End If

        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Replaces the comments of the listed students. For each Rut in the first column of ruts it
    ''' deletes that student's rows for this test, then it inserts every row of comentarios. The
    ''' delete pass must come first, or the old rows would remain next to the new ones.
    ''' </summary>
    Public Shared Sub updateComentarios(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal comentarios As DataTable, ByVal ruts As DataTable)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Comentarios" + sufijoSeguro(tipo) + " WHERE IdPrueba = @id AND IdAlumno IN (SELECT IdAlumno FROM Alumnos A WHERE Rut = @rut)"

        For Each r As DataRow In ruts.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' Hyphens are removed so that a value such as "12345678-9" matches the stored form
            ' "123456789".
            cmd.Parameters.AddWithValue("@rut", r(0).ToString().Replace("-", ""))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
            End Try
        Next

        ' IdAlumno is resolved by a subquery on the normalised Rut. A Rut with no matching student
        ' therefore gives a NULL IdAlumno.
        cmd.CommandText = "INSERT INTO Comentarios" + sufijoSeguro(tipo) + "(IdPrueba,IdAlumno,Nro,Comentario,XIni,YIni,XFin,YFin,Hoja) VALUES (@id,(SELECT A.IdAlumno FROM Alumnos A WHERE A.Rut = @rut),@nro,@comm,@xini,@yini,@xfin,@yfin,@hoja)"

        For Each r As DataRow In comentarios.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' Apostrophes are stripped as well as hyphens, so "12'345678-9" becomes "123456789".
            cmd.Parameters.AddWithValue("@rut", r("Rut").ToString().Replace("-", "").Replace("'", ""))
            cmd.Parameters.AddWithValue("@nro", r("Nro"))
            cmd.Parameters.AddWithValue("@comm", r("Comentario"))
            cmd.Parameters.AddWithValue("@xini", r("XIni"))
            cmd.Parameters.AddWithValue("@yini", r("YIni"))
            cmd.Parameters.AddWithValue("@xfin", r("XFin"))
            cmd.Parameters.AddWithValue("@yfin", r("YFin"))
            cmd.Parameters.AddWithValue("@hoja", r("Hoja"))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Appends comment rows with the same insert as updateComentarios but deletes nothing first, so
    ''' calling it twice for the same rows stores them twice.
    ''' </summary>
    Public Shared Sub guardarComentarios(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal comentarios As DataTable)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO Comentarios" + sufijoSeguro(tipo) + "(IdPrueba,IdAlumno,Nro,Comentario,XIni,YIni,XFin,YFin,Hoja) VALUES (@id,(SELECT A.IdAlumno FROM Alumnos A WHERE A.Rut = @rut),@nro,@comm,@xini,@yini,@xfin,@yfin,@hoja)"

        For Each r As DataRow In comentarios.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@rut", r("Rut").ToString().Replace("-", "").Replace("'", ""))
            cmd.Parameters.AddWithValue("@nro", r("Nro"))
            cmd.Parameters.AddWithValue("@comm", r("Comentario"))
            cmd.Parameters.AddWithValue("@xini", r("XIni"))
            cmd.Parameters.AddWithValue("@yini", r("YIni"))
            cmd.Parameters.AddWithValue("@xfin", r("XFin"))
            cmd.Parameters.AddWithValue("@yfin", r("YFin"))
            cmd.Parameters.AddWithValue("@hoja", r("Hoja"))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Inserts a new answer type. Each element of topciones, from 0 to 9, fills one of the columns
    ''' A to J in order, and opciones is stored separately.
    ''' </summary>
    Public Shared Sub addTipo(ByVal rutacn As String, ByVal nombre As String, ByVal topciones As String(), ByVal opciones As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO Tipos(Nombre, Opciones, A, B, C, D, E, F, G, H, I, J) VALUES(@nombre, @opciones, @o1, @o2, @o3, @o4, @o5, @o6, @o7, @o8, @o9, @o10)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@opciones", opciones)
        ' topciones must hold at least ten elements. This loop runs outside the Try, so a shorter
        ' array throws to the caller.
        For k = 0 To 9
            cmd.Parameters.AddWithValue("@o" + (k + 1).ToString, topciones(k))
        Next
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al insertar el tipo definido. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Renames a type and rewrites its ten option labels. The Opciones count column is not changed
    ''' here.
    ''' </summary>
    Public Shared Sub updateTipo(ByVal rutacn As String, ByVal nombre As String, ByVal opciones As String(), ByVal id As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Tipos SET Nombre = @nombre, A = @o1, B = @o2, C = @o3, D = @o4, E = @o5, F = @o6, G = @o7, H = @o8, I = @o9, J = @o10 WHERE IdTipo = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        For k = 0 To 9
            cmd.Parameters.AddWithValue("@o" + (k + 1).ToString, opciones(k))
        Next
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el tipo definido. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns each answer type used in a survey's distribution once, thanks to DISTINCT, with its
    ''' name, option count and labels A to J.
    ''' </summary>
    Public Shared Function getTipos(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT T.Nombre, " & _
                         "T.IdTipo, T.Opciones, T.A, T.B, T.C, T.D, T.E, T.F, T.G, T.H, T.I, T.J " & _
                         "FROM DistribucionEncuesta D INNER JOIN Encuestas E " & _
                         "ON D.IdEncuesta = E.IdEncuesta INNER JOIN Tipos T ON D.IdTipo = T.IdTipo " & _
                         "WHERE E.IdEncuesta = @id"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los tipos de respuesta. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Saves a survey's title, subtitle, institution and the text of its grid rows. In the grid,
    ''' column 0 holds the question number or a non-numeric marker, and column 1 holds the text.
    ''' </summary>
    Public Shared Sub guardarDatosEncuesta(ByVal rutacn As String, ByVal titulo As String, ByVal subtitulo As String, _
                                           ByVal institucion As String, ByVal datapreg As DataGridView, ByVal edit As Boolean, _
                                           ByVal idenc As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' In edit mode the survey id is known, so the header and every row are updated in place.
        ' The first failure stops the whole method.
        If edit Then
            cmd.CommandText = "UPDATE DataEncPers SET Titulo = @b, Subtitulo = @c, Institucion = @d WHERE IdEncuesta = @a"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@a", idenc)
            cmd.Parameters.AddWithValue("@b", titulo)
            cmd.Parameters.AddWithValue("@c", subtitulo)
            cmd.Parameters.AddWithValue("@d", institucion)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
                Exit Sub
            End Try
            Dim temaactual As Integer = 0
            For k = 0 To datapreg.RowCount - 1
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@a", idenc)
                cmd.Parameters.AddWithValue("@c", datapreg(1, k).Value)
                ' A numeric column 0 marks a question, and its value is used as the question
                ' number. Any other value marks a topic, and topics are numbered by the order they
                ' appear. For rows "T", "1", "2", "T", "3" the topic texts go to topics 1 and 2.
                If IsNumeric(datapreg(0, k).Value) Then
                    cmd.CommandText = "UPDATE PregsEncPers SET Enunciado = @c WHERE IdEncuesta = @a AND Pregunta = @b"
                    cmd.Parameters.AddWithValue("@b", datapreg(0, k).Value)
                Else
                    temaactual += 1
                    cmd.CommandText = "UPDATE TemasEncPers SET Enunciado = @c WHERE IdEncuesta = @a AND Tema = @b"
                    cmd.Parameters.AddWithValue("@b", temaactual)
                End If
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox(ErrorToString())
                    Exit Sub
                End Try
            Next
        Else
            ' For a new survey the id is taken as the largest IdEncuesta already in Encuestas, so
            ' the Encuestas row must exist before this call. On an empty table the scalar cannot
            ' convert to Long, and the method stops with a message.
            cmd.CommandText = "SELECT MAX(IdEncuesta) FROM Encuestas"
            Dim idnueva As Long = 0
            Try
                cn.Open()
                idnueva = cmd.ExecuteScalar()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
                Exit Sub
            End Try
            cmd.CommandText = "INSERT INTO DataEncPers(IdEncuesta,Titulo,Subtitulo,Institucion) VALUES (@a,@b,@c,@d)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@a", idnueva)
            cmd.Parameters.AddWithValue("@b", titulo)
            cmd.Parameters.AddWithValue("@c", subtitulo)
            cmd.Parameters.AddWithValue("@d", institucion)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString())
                Exit Sub
            End Try
            ' Question rows are inserted under the new id. Topic rows go through the same
            ' sequential numbering as in edit mode and update TemasEncPers.
            Dim temaactual As Integer = 0
            For k = 0 To datapreg.RowCount - 1
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@a", idnueva)
                cmd.Parameters.AddWithValue("@c", datapreg(1, k).Value)
                If IsNumeric(datapreg(0, k).Value) Then
                    cmd.CommandText = "INSERT INTO PregsEncPers(IdEncuesta,Pregunta,Enunciado) VALUES (@a,@b,@c)"
                    cmd.Parameters.AddWithValue("@b", datapreg(0, k).Value)
                Else
                    temaactual += 1
                    cmd.CommandText = "UPDATE TemasEncPers SET Enunciado = @c WHERE IdEncuesta = @a AND Tema = @b"
                    cmd.Parameters.AddWithValue("@b", temaactual)
                End If
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox(ErrorToString())
                    Exit For
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a two-element array: element 0 is the DataEncPers header row and element 1 holds the
    ''' PregsEncPers questions. If a query fails, its table is left empty.
    ''' </summary>
    Public Shared Function getDataEnc(ByVal rutacn As String, ByVal id As Long) As DataTable()
        Dim dtdata As New DataTable
        Dim dtpreg As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT * FROM DataEncPers WHERE IdEncuesta = @a"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@a", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dtdata)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        cmd.CommandText = "SELECT * FROM PregsEncPers WHERE IdEncuesta = @a"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@a", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dtpreg)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Return {dtdata, dtpreg}
    End Function

    ''' <summary>
    ''' Returns one Opciones value per distribution row of the survey, ordered by Pregunta, so row n
    ''' gives the option count of the n-th question.
    ''' </summary>
    Public Shared Function loadOpciones(ByVal rutacn As String, ByVal id As Long) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT T.Opciones FROM Tipos T INNER JOIN DistribucionEncuesta D ON T.IdTipo = D.IdTipo WHERE D.IdEncuesta = @id ORDER BY D.Pregunta"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Loads a custom survey for editing. It fills the caller's asig table with the question count
    ''' per topic and type; one topic with two types yields two rows. It then sets nombre, temas and
    ''' the three text boxes, and returns the questions and topics as a two-element array.
    ''' </summary>
    Public Shared Function cargaEncuestaPersonalizada(ByVal rutacn As String, ByVal id As Long, ByRef asig As DataTable, ByRef nombre As String, ByRef temas As Integer, ByRef titulo As TextBox, ByRef subtitulo As TextBox, ByRef institucion As TextBox) As DataTable()

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Tema, COUNT(Pregunta) AS Preguntas, IdTipo AS Tipo FROM DistribucionEncuesta WHERE IdEncuesta = @id GROUP BY Tema, IdTipo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(asig)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Dim dat1 As New DataTable
        ' The @id parameter added earlier is still attached to the command, so the following
        ' queries reuse it without clearing.
        cmd.CommandText = "SELECT Nombre, Temas FROM Encuestas WHERE IdEncuesta = @id"
        da.SelectCommand = cmd
        Try
            da.Fill(dat1)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try
        ' These reads sit outside the Try, so a survey missing from Encuestas or DataEncPers
        ' throws to the caller after the message box.
        nombre = dat1(0)(0)
        temas = dat1(0)(1)

        Dim dat2 As New DataTable
        cmd.CommandText = "SELECT Titulo, Subtitulo, Institucion FROM DataEncPers WHERE IdEncuesta = @id"
        da.SelectCommand = cmd
        Try
            da.Fill(dat2)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try
        titulo.Text = dat2(0)(0)
        subtitulo.Text = dat2(0)(1)
        institucion.Text = dat2(0)(2)

        Dim dat3 As New DataTable
        cmd.CommandText = "SELECT * FROM PregsEncPers WHERE IdEncuesta = @id"
        da.SelectCommand = cmd
        Try
            da.Fill(dat3)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try

        Dim dat4 As New DataTable
        cmd.CommandText = "SELECT * FROM TemasEncPers WHERE IdEncuesta = @id"
        da.SelectCommand = cmd
        Try
            da.Fill(dat4)
        Catch ex As Exception
            MsgBox(ErrorToString())
        End Try
        Return {dat3, dat4}
    End Function

    ''' <summary>
    ''' Stores one response string for the survey given by enc.Id, together with its date and group
    ''' number, as a single row.
    ''' </summary>
    Public Shared Sub addResp(ByVal rutacn As String, ByVal resp As String, ByVal enc As Estructuras.Encuesta, ByVal fecha As DateTime, ByVal grupo As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO ResultadosEncuesta(IdEncuesta, Respuesta, Fecha, Grupo) VALUES (@id, @resp, @fecha, @grupo)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", enc.Id)
        cmd.Parameters.AddWithValue("@resp", resp)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        cmd.Parameters.AddWithValue("@grupo", grupo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al guardar las respuestas. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
End Class
