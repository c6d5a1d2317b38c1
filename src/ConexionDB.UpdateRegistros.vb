' Updates tests, courses, students, teachers and subjects in a MySQL database, and loads answer
' keys, all through the class's shared cn, cmd and da objects. Every method that touches the
' database first sets cn.ConnectionString from an argument and points cmd at cn, then clears and
' re-adds parameters. It opens and closes cn around each statement, so each call leaves no open
' connection behind for the next one. Table names are built by appending tipo to a prefix such as
' Pruebas, Respuestas or EjesHabs, so one method serves several test families. Failures are
' reported in a message box, and the method then returns False, returns early or exits, skipping
' every later step.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB


#Region "Pruebas"


    ''' <summary>
    ''' Stores four form files in PDF1 to PDF4 of the row for Idprueba in the table Pruebas plus
    ''' tipo. It returns True whenever the statement runs without an exception, even if no row
    ''' matched.
    ''' </summary>
    Public Shared Function addPruebasPDF(ByVal Idprueba As Integer, ByVal tipo As String, ByVal Forma1 As Byte(), ByVal Forma2 As Byte(), ByVal Forma3 As Byte(), ByVal Forma4 As Byte(), ByVal rutacn As String) As Boolean
        ' Mini variants use the table of their full test, so "PSUMini" becomes "PSU" and the
        ' statement targets PruebasPSU.
        If tipo = "PSUMini" Then
            tipo = "PSU"
        End If
        If tipo = "PTUMini" Then
            tipo = "PTU"
        End If
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds, so with 999999 the client effectively never cuts off a slow
        ' upload of large byte arrays.
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Pruebas" & tipo & " SET PDF1=@f1, PDF2=@f2,PDF3=@f3,PDF4=@f4 WHERE IdPrueba=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", Idprueba)
        cmd.Parameters.AddWithValue("@f1", Forma1)
        cmd.Parameters.AddWithValue("@f2", Forma2)
        cmd.Parameters.AddWithValue("@f3", Forma3)
        cmd.Parameters.AddWithValue("@f4", Forma4)

        ' Opening inside Try means a failed connection is also caught. Closing in the Catch keeps
        ' the shared connection from staying open for the next method.
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar archivos de la prueba en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try

    End Function

    Public Shared Function updatePruebasPDF(ByVal Idprueba As Integer, ByVal tipo As String, ByVal Numero As Integer, ByVal Archivo As Byte(), ByVal rutacn As String) As Boolean
        Dim nombrepdf As String = ""
        ' Any Numero outside 1 to 4 leaves nombrepdf empty, and the text "SET  =@archivo" is
        ' invalid SQL. The Catch then reports it and returns False.
        Select Case Numero
            Case 1
                nombrepdf = "PDF1"
            Case 2
                nombrepdf = "PDF2"
            Case 3
                nombrepdf = "PDF3"
            Case 4
                nombrepdf = "PDF4"
        End Select

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "PSUMini" Then
            tipo = "PSU"
        End If
        If tipo = "PTUMini" Then
            tipo = "PTU"
        End If
        cmd.CommandText = "UPDATE Pruebas" & tipo & " SET " & nombrepdf & " =@archivo WHERE IdPrueba=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", Idprueba)
        cmd.Parameters.AddWithValue("@archivo", Archivo)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar archivos de la prueba en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets AplicableWeb to 1 when the number of stored files equals Formas, and to 0 otherwise.
    ''' Unlike the two methods above, tipo is used exactly as given, with no Mini mapping.
    ''' </summary>
    Public Shared Function updateAplicableWeb(ByVal Idprueba As Integer, ByVal tipo As String, ByVal Formas As Integer, ByVal rutacn As String) As Boolean
        Dim Qformas As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim tabla As New DataTable

        ' Each CASE turns a column into '1' when it holds a file and '0' when it is NULL. The row
        ' therefore holds four flags that can simply be added.
        cmd.CommandText = "SELECT CASE ISNULL(PDF1) WHEN 0 THEN '1' ELSE '0' END AS PDF1,CASE ISNULL(PDF2) WHEN 0 THEN '1' ELSE '0' END AS PDF2,CASE ISNULL(PDF3) WHEN 0 THEN '1' ELSE '0' END AS PDF3,CASE ISNULL(PDF4) WHEN 0 THEN '1' ELSE '0' END AS PDF4 FROM Pruebas" & tipo & " WHERE IdPrueba=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", Idprueba)
        da.SelectCommand = cmd

        Try
            ' Fill opens and closes the closed shared connection by itself, which is why no Open
            ' call precedes it.
            da.Fill(tabla)
            Dim ContCol As Integer = 0
            Dim ContTotal As Integer = 0
            Dim Aplica As Integer = 0
            If tabla.Rows.Count > 0 Then
                For Each dr As DataRow In tabla.Rows
                    For Each col As DataColumn In tabla.Columns
                        ' The flags are summed across all columns. For example, PDF1 and PDF2
                        ' filled with PDF3 and PDF4 NULL gives 1+1+0+0 = 2.
                        ContTotal += CType(dr.Item(ContCol), Integer)
                        ContCol += 1
                    Next
                Next
            End If
            ' The comparison is exact equality. A total of 2 with Formas=2 gives Aplica=1, while
            ' Formas=3, or three files with Formas=2, gives 0. If no row is found, the total stays
            ' 0, so only Formas=0 would then mark the test applicable.
            If ContTotal = Formas Then
                Aplica = 1
            End If
            cmd.CommandText = "UPDATE Pruebas" & tipo & " SET AplicableWeb=@aplica WHERE IdPrueba=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@aplica", Aplica)
            cmd.Parameters.AddWithValue("@id", Idprueba)
            ' This inner handler covers only the UPDATE and closes cn. The outer handler covers
            ' the SELECT, where Fill has already managed the connection.
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar estado web de la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Return False
            End Try
            Return True
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar si la prueba es aplicable web. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function


#End Region

#Region "Editar"

    ''' <summary>
    ''' Renames a course and assigns it to a grade. As a Sub it reports failure only through the
    ''' message box, so callers cannot detect it.
    ''' </summary>
    Public Shared Sub updateCursos(ByVal nombre As String, ByVal grado As Integer, ByVal curso As Integer, ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Cursos SET Nombre = @nombre, IdGrado = @grado WHERE IdCurso = @curso"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@grado", grado)
        cmd.Parameters.AddWithValue("@curso", curso)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar el curso en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Runs a sequence of separate statements: an optional mail change in the master database, then
    ''' name and mail in the local Alumnos table, then a reset of NivelAlumno, then a rebuild of
    ''' RelAlumCur from the grid. Each statement runs in its own open and close, so an Exit Sub
    ''' part-way leaves the earlier statements in effect.
    ''' </summary>
    Public Shared Sub updateAlumnos(ByVal cliente As Long, ByVal nombre As String, ByVal alumno As Integer, ByVal niveles As DataGridView, ByVal curso As Integer, ByVal grado As Integer, ByVal mail As String, ByVal rutacn As String, ByVal web As Boolean)
        Dim rut As String
        Dim IdGen As Long

        If web Then
            ' The master row is found by the rut read from the local database together with
            ' cliente. The update is then keyed by the resulting IdGen, not by the local alumno
            ' id.
            rut = GetRutAlumno(rutacn, alumno)
            IdGen = getIdAlumno(rutamaster, rut, cliente)
            cn.ConnectionString = rutamaster
            cmd.Connection = cn
            cmd.CommandTimeout = 999999

            cmd.CommandText = "UPDATE Alumnos SET Correo = @Correo WHERE IdAlumno = @Rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Correo", mail)
            cmd.Parameters.AddWithValue("@Rut", IdGen)

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al editar el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

        End If

        ' The web branch left cn pointing at rutamaster, so the connection string must be reset
        ' before the local updates.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Alumnos SET Nombre = @nombre, Mail = @mail WHERE IdAlumno = @alumno"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@alumno", alumno)
        cmd.Parameters.AddWithValue("@mail", mail)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        Dim rels As New DataTable

        ' Collects every IdRel linked to the grade that the course belongs to. A grade with five
        ' relations yields five rows, and each becomes one NivelAlumno row below.
        cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Grados G ON R.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)
        da.SelectCommand = cmd

        Try
            da.Fill(rels)
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        'borrar niveles
        cmd.CommandText = "DELETE FROM NivelAlumno WHERE IdAlumno = @alumno"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' Every relation starts again at Niv 1, dated today, with Prom 0, so any previous levels
        ' and averages are discarded.
        For Each row As DataRow In rels.Rows
            cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@alumno, @rel, @niv, @fecha, @prom)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alumno", alumno)
            cmd.Parameters.AddWithValue("@rel", row(0))
            cmd.Parameters.AddWithValue("@niv", 1)
            cmd.Parameters.AddWithValue("@fecha", Today)
            cmd.Parameters.AddWithValue("@prom", 0)

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

        'borrar curso
        cmd.CommandText = "DELETE FROM RelAlumCur WHERE IdAlumno =  @alumno"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' Each grid row supplies the relation id from cell 1 and the level from cell 3. The column
        ' order of the grid passed in must match these indexes.
        For Each row As DataGridViewRow In niveles.Rows
            cmd.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@alumno, @curso, @rel, @niv)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alumno", alumno)
            cmd.Parameters.AddWithValue("@curso", curso)
            cmd.Parameters.AddWithValue("@rel", row.Cells(1).Value)
            cmd.Parameters.AddWithValue("@niv", row.Cells(3).Value)

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Renames the teacher in the local database. When web is True, it then copies correo into the
    ''' Profesores table of the database at rutacn2, matched by the teacher's Rut. Without web,
    ''' correo is ignored.
    ''' </summary>
    Public Shared Sub updateProfesores(ByVal nombre As String, ByVal profesor As Integer, ByVal rutacn As String, ByVal correo As String, ByVal rutacn2 As String, ByVal web As Boolean)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Profesores SET Nombre = @nombre WHERE IdProfesor = @profesor"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@profesor", profesor)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar el profesor en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        If web Then 'editar correo del profe en la master
            ' Rut links the two databases, so it is read locally before switching connections.
            cmd.CommandText = "SELECT Rut FROM Profesores WHERE IdProfesor = @profesor"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@profesor", profesor)
            Dim rut As String = ""
            Try
                cn.Open()
                ' If no row matches, ExecuteScalar returns Nothing and ToString throws. The Catch
                ' then reports the error and skips the remote update.
                rut = cmd.ExecuteScalar.ToString
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al editar el profesor en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
            ' cn was closed in the Try above, and a connection string can only be changed on a
            ' closed connection.
            cn.ConnectionString = rutacn2
            cmd.Connection = cn
            cmd.CommandTimeout = 999999

            cmd.CommandText = "UPDATE Profesores SET Correo = @mail WHERE Rut = @rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@mail", correo)
            cmd.Parameters.AddWithValue("@rut", rut)

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al editar el profesor en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Updates the subject's name and its type id in one statement. As a Sub it reports failure
    ''' only through the message box.
    ''' </summary>
    Public Shared Sub updateAsignaturas(ByVal nombre As String, ByVal asignatura As Integer, ByVal grados As ListBox, ByVal rutacn As String, idTipo As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Asignaturas SET Nombre = @nombre, Tipo = @Tipo WHERE IdAsignatura = @asignatura"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@asignatura", asignatura)
        cmd.Parameters.AddWithValue("@Tipo", idTipo)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar la asignatura en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

#End Region

#Region "PAGE"

    ''' <summary>
    ''' Returns one DataTable per form, where index i holds the rows with Forma = i+1 ordered by
    ''' question. For example, formas=2 yields pauta(0) for form 1 and pauta(1) for form 2.
    ''' </summary>
    Public Shared Function loadPauta(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal formas As Integer) As DataTable()
        Dim pauta(formas - 1) As DataTable

        ' "Base" tests never query the database. They get a single empty table with six columns,
        ' the same width as Pregunta plus A to E, whatever formas is.
        If tipo = "Base" Then
            ReDim pauta(0)
            pauta(0) = New DataTable
            pauta(0).Columns.Add()
            pauta(0).Columns.Add()
            pauta(0).Columns.Add()
            pauta(0).Columns.Add()
            pauta(0).Columns.Add()
            pauta(0).Columns.Add()
            Return pauta
        Else
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            ' "Libre" tests have answer columns A to H, so their tables are nine columns wide
            ' instead of six.
            If tipo = "Libre" Then
                cmd.CommandText = "SELECT Pregunta, A, B, C, D, E, F, G, H FROM Respuestas" & tipo & " WHERE IdPrueba = @id AND Forma = @forma ORDER BY Pregunta ASC"
            Else
                cmd.CommandText = "SELECT Pregunta, A, B, C, D, E FROM Respuestas" & tipo & " WHERE IdPrueba = @id AND Forma = @forma ORDER BY Pregunta ASC"
            End If

            For i As Integer = 0 To formas - 1
                pauta(i) = New DataTable
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@forma", i + 1)
                cmd.Parameters.AddWithValue("@id", id)
                da.SelectCommand = cmd
                Try
                    da.Fill(pauta(i))
                Catch ex As Exception
                    MsgBox("Se produjo un error al cargar la(s) pauta(s) de la prueba seleccionada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    ' On failure the array is returned as it stands, so the entries for later
                    ' forms stay Nothing and callers must check for them.
                    Return pauta
                End Try
            Next

            Return pauta
        End If
    End Function

    ''' <summary>
    ''' Like the overload above, but keeps only the questions whose EjesHabs row belongs to category
    ''' esh of kind tiporep. For "Base" it returns an array whose entries are all Nothing.
    ''' </summary>
    Public Shared Function loadPauta(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal formas As Integer, ByVal esh As Long, ByVal tiporep As String) As DataTable()
        Dim pauta(formas - 1) As DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "Base" Then
            Return pauta
        End If

        If tipo = "Libre" Then
            ' The column name is built from tiporep. For example, tiporep "Habilidad" filters on
            ' ESH.IdHabilidad.
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E, R.F, R.G, R.H FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.Id" & tiporep & " = @esh ORDER BY R.Pregunta ASC"
        ElseIf (tiporep = "HabilidadCognitiva" Or tiporep = "TipoTexto") And tipo = "Curr" Then
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.Id" & tiporep & " = @esh ORDER BY R.Pregunta ASC"
        ElseIf tiporep = "Eje" And (tipo = "Curr" Or tipo = "SIMCE") Then
            ' Axes are not stored on the question. A question matches when its IdOAE appears in
            ' RelEjesOAE for axis esh; with esh=7, that means any OAE related to axis 7.
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.IdOAE in (SELECT IdOAE FROM RelEjesOAE where IdEje=@esh) ORDER BY R.Pregunta ASC"
        ElseIf tiporep = "Eje" And tipo = "TP" Then
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.IDTP_OA = @esh ORDER BY R.Pregunta ASC"
        ElseIf tiporep = "OAE" And tipo = "TP" Then
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.IDTP_OA = @esh ORDER BY R.Pregunta ASC"
        ElseIf tiporep = "Habilidad" And tipo = "TP" Then
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.IDTP_AE = @esh ORDER BY R.Pregunta ASC"
        ElseIf tiporep = "OAH" And tipo = "TP" Then
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.IDTP_CE = @esh ORDER BY R.Pregunta ASC"
        Else
            cmd.CommandText = "SELECT R.Pregunta, R.A, R.B, R.C, R.D, R.E FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " ESH ON R.IdPrueba = ESH.IdPrueba WHERE R.IdPrueba = @id AND R.Forma = @forma AND R.Pregunta = ESH.Pregunta AND ESH.Id" & tiporep & " = @esh ORDER BY R.Pregunta ASC"
        End If

        ' The same command text is reused for every form. Only the parameters are rebuilt, with
        ' esh bound again on each pass because Clear removes it.
        For i As Integer = 0 To formas - 1
            pauta(i) = New DataTable
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@forma", i + 1)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@esh", esh)
            da.SelectCommand = cmd
            Try
                da.Fill(pauta(i))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar la(s) pauta(s) de la prueba seleccionada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' A failure stops the loop, and the later forms are left as Nothing in the
                ' returned array.
                Return pauta
            End Try
        Next

        Return pauta
    End Function

#End Region

End Class
