' Seeds a fixed list of subject and grade pairs into a MySQL school database and reads student and
' test-result data back from it. The seeding routine runs only when a marker subject is absent;
' for each pair it finds or creates the subject row and the subject–grade relation, enrols the
' grade's students in a new relation, and then imports that pair's Excel workbooks. The other
' routines share the class-level cn, cmd and da objects, resetting their connection string on
' every call, and each reports errors in a message box and returns an empty or default result. The
' result queries rebuild school and course labels from the text of the course name.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB

    '########################### ME SALIO DEL FORTO ACTUALIZAR DB ################

    Public Shared Sub updateDB33333(ByVal rutacn As String)

        ' Local connection, command and adapter carry every step of the seeding, so it does not
        ' touch the shared cn, cmd and da objects that the other methods reset.
        Dim cn1 As New MySqlConnection
        Dim cmd1 As New MySqlCommand
        Dim da1 As New MySqlDataAdapter


        cn1.ConnectionString = rutacn
        cmd1.Connection = cn1
        ' MySqlCommand measures this timeout in seconds, so long imports on large tables are not
        ' cut off by the driver.
        cmd1.CommandTimeout = 999999


        Dim dtv As New DataTable

        ' Acts as a once-only guard: if this subject name already exists, the whole seeding block
        ' below is skipped.
        cmd1.CommandText = "select distinct IdAsignatura from Asignaturas where Nombre LIKE 'Decisión vocacional y proyecto de vida'"
        da1.SelectCommand = cmd1
        Try
            ' A failed lookup is swallowed and leaves dtv empty, so a query error makes the
            ' seeding run rather than be skipped.
            da1.Fill(dtv)
        Catch ex As Exception
        End Try

        If dtv.Rows.Count = 0 Then


            ' Each row is one subject name paired with an IdGrado value, 11 or 12; most subjects
            ' appear once per grade, but the first four appear for only one grade.
            Dim dta As New DataTable
            dta.Columns.Add(New DataColumn("Asignatura", GetType(String)))
            dta.Columns.Add(New DataColumn("Grado", GetType(Integer)))
            dta.Rows.Add({"Bienestar y Salud", 11})
            dta.Rows.Add({"Seguridad, prevención y autocuidado", 11})
            dta.Rows.Add({"Ambiente y Sostenibilidad", 12})
            dta.Rows.Add({"Tecnologia y sociedad", 12})
            dta.Rows.Add({"Educación Ciudadana", 11})
            dta.Rows.Add({"Educación Ciudadana", 12})
            dta.Rows.Add({"Filosofia", 11})
            dta.Rows.Add({"Filosofia", 12})
            dta.Rows.Add({"Ingles", 11})
            dta.Rows.Add({"Ingles", 12})
            dta.Rows.Add({"Lengua y Literatura", 11})
            dta.Rows.Add({"Lengua y Literatura", 12})
            dta.Rows.Add({"Matemática", 11})
            dta.Rows.Add({"Matemática", 12})
            dta.Rows.Add({"Artes visuales", 11})
            dta.Rows.Add({"Artes visuales", 12})
            dta.Rows.Add({"Danza", 11})
            dta.Rows.Add({"Danza", 12})
            dta.Rows.Add({"Música", 11})
            dta.Rows.Add({"Música", 12})
            dta.Rows.Add({"Teatro", 11})
            dta.Rows.Add({"Teatro", 12})
            dta.Rows.Add({"Educación física y salud", 11})
            dta.Rows.Add({"Educación física y salud", 12})
            dta.Rows.Add({"Mundo Global", 11})
            dta.Rows.Add({"Mundo Global", 12})
            dta.Rows.Add({"Chile y la región latinoamericana", 11})
            dta.Rows.Add({"Chile y la región latinoamericana", 12})
            dta.Rows.Add({"Decisión vocacional y proyecto de vida", 11})
            dta.Rows.Add({"Decisión vocacional y proyecto de vida", 12})
            dta.Rows.Add({"Factores protectores y de riesgos personales y sociales", 11})
            dta.Rows.Add({"Factores protectores y de riesgos personales y sociales", 12})
            dta.Rows.Add({"Planificación y metas", 11})
            dta.Rows.Add({"Planificación y metas", 12})
            dta.Rows.Add({"Vínculos y relaciones interpersonales", 11})
            dta.Rows.Add({"Vínculos y relaciones interpersonales", 12})
            dta.Rows.Add({"Estética", 11})
            dta.Rows.Add({"Estética", 12})
            dta.Rows.Add({"Filosofía politica", 11})
            dta.Rows.Add({"Filosofía politica", 12})
            dta.Rows.Add({"Seminario de filosofía", 11})
            dta.Rows.Add({"Seminario de filosofía", 12})
            dta.Rows.Add({"Comprencsión historica del presente", 11})
            dta.Rows.Add({"Comprencsión historica del presente", 12})
            dta.Rows.Add({"Geografía, territorio y desafios socioambientales", 11})
            dta.Rows.Add({"Geografía, territorio y desafios socioambientales", 12})
            dta.Rows.Add({"Economía y sociedad", 11})
            dta.Rows.Add({"Economía y sociedad", 12})
            dta.Rows.Add({"Taller de literatura", 11})
            dta.Rows.Add({"Taller de literatura", 12})
            dta.Rows.Add({"Lectura y escritura especializadas", 11})
            dta.Rows.Add({"Lectura y escritura especializadas", 12})
            dta.Rows.Add({"Participación y argumentación en democracia", 11})
            dta.Rows.Add({"Participación y argumentación en democracia", 12})
            dta.Rows.Add({"Biología de los ecosistemas", 11})
            dta.Rows.Add({"Biología de los ecosistemas", 12})
            dta.Rows.Add({"Biología celular y molecular", 11})
            dta.Rows.Add({"Biología celular y molecular", 12})
            dta.Rows.Add({"Ciencias de la salud", 11})
            dta.Rows.Add({"Ciencias de la salud", 12})
            dta.Rows.Add({"Física", 11})
            dta.Rows.Add({"Física", 12})
            dta.Rows.Add({"Química", 11})
            dta.Rows.Add({"Química", 12})
            dta.Rows.Add({"Límites, derivadas e integrales", 11})
            dta.Rows.Add({"Límites, derivadas e integrales", 12})
            dta.Rows.Add({"Probabilidades y estadística descriptiva e inferencial", 11})
            dta.Rows.Add({"Probabilidades y estadística descriptiva e inferencial", 12})
            dta.Rows.Add({"Pensamiento computacional y programación", 11})
            dta.Rows.Add({"Pensamiento computacional y programación", 12})
            dta.Rows.Add({"Geometría 3D", 11})
            dta.Rows.Add({"Geometría 3D", 12})
            dta.Rows.Add({"Artes visuales, audiovisuales y multimediales", 11})
            dta.Rows.Add({"Artes visuales, audiovisuales y multimediales", 12})
            dta.Rows.Add({"Creación y composición musical", 11})
            dta.Rows.Add({"Creación y composición musical", 12})
            dta.Rows.Add({"Diseño y arquitectura", 11})
            dta.Rows.Add({"Diseño y arquitectura", 12})
            dta.Rows.Add({"Interpretación y creación en danza", 11})
            dta.Rows.Add({"Interpretación y creación en danza", 12})
            dta.Rows.Add({"Interpretación y creación en teatro", 11})
            dta.Rows.Add({"Interpretación y creación en teatro", 12})
            dta.Rows.Add({"Interpretación musical", 11})
            dta.Rows.Add({"Interpretación musical", 12})
            dta.Rows.Add({"Promoción de estilos de vida activos y saludables", 11})
            dta.Rows.Add({"Promoción de estilos de vida activos y saludables", 12})
            dta.Rows.Add({"Ciencias del ejercicio físico y deportivo", 11})
            dta.Rows.Add({"Ciencias del ejercicio físico y deportivo", 12})
            dta.Rows.Add({"Expresión corporal", 11})
            dta.Rows.Add({"Expresión corporal", 12})


            ' Each pair is handled in full (subject, relation, enrolment, workbook imports) before
            ' the next one starts; an error in the database steps ends the loop and leaves the
            ' earlier pairs committed.
            For i = 0 To dta.Rows.Count - 1


                Dim dt As New DataTable

                ' The names contain no % or _ wildcards, so LIKE finds the subject by its whole
                ' name, subject to the column's collation.
                cmd1.CommandText = "select distinct IdAsignatura from Asignaturas where Nombre LIKE @nombre"
                cmd1.Parameters.Clear()
                cmd1.Parameters.AddWithValue("@nombre", dta.Rows(i).Item(0).ToString)
                da1.SelectCommand = cmd1
                Try
                    ' Fill opens the closed connection itself and closes it again, so no explicit
                    ' Open is needed around adapter reads.
                    da1.Fill(dt)
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn1.Close()
                    Exit For
                End Try

                ' Zero stays in idA only if neither branch assigns it; both branches either set it
                ' or leave the loop.
                Dim idA As Integer = 0

                If dt.Rows.Count > 0 Then
                    ' Reuses the first matching subject id when the name already exists.
                    idA = dt.Rows(0).Item(0)


                Else
                    cmd1.CommandText = "INSERT INTO Asignaturas(Nombre) VALUES (@nombre)"

                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@nombre", dta.Rows(i).Item(0).ToString)

                    Try
                        cn1.Open()
                        cmd1.ExecuteNonQuery()
                        ' LastInsertedId holds the auto-increment key produced by this INSERT on
                        ' this connection.
                        idA = CInt(cmd1.LastInsertedId)
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    ' The new subject's id comes from the insert above and is read back by that
                    ' id.
                    cmd1.CommandText = "SELECT IdAsignatura FROM Asignaturas WHERE IdAsignatura = @nuevo"
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@nuevo", idA)


                    Try
                        cn1.Open()
                        ' ExecuteScalar returns the first column of the first row, which is the id
                        ' just inserted.
                        idA = cmd1.ExecuteScalar
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                End If
                Dim dtr As New DataTable

                ' The relation lookup splices the ids straight into the text, e.g. idA 57 and
                ' grade 11 give "… IdAsignatura= 57 and IdGrado= 11".
                cmd1.CommandText = "select distinct IdRel from RelAsigGrad where IdAsignatura= " & idA & " and IdGrado= " & dta.Rows(i).Item(1).ToString
                da1.SelectCommand = cmd1
                Try
                    da1.Fill(dtr)
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn1.Close()
                    Exit For
                End Try
                Dim idrel As Integer = 0

                ' When the relation already exists, no axis, skill or student rows are added; only
                ' the workbook imports below run for it.
                If dtr.Rows.Count > 0 Then
                    idrel = dtr.Rows(0).Item(0)

                Else

                    ' IdGrado is passed as the grade text, such as "11"; MySQL converts it to the
                    ' column type.
                    cmd1.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (@asignatura, @grado)"

                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@asignatura", idA)
                    cmd1.Parameters.AddWithValue("@grado", dta.Rows(i).Item(1).ToString)

                    Try
                        cn1.Open()
                        cmd1.ExecuteNonQuery()
                        idrel = CInt(cmd1.LastInsertedId)
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    ' The same applies here: the relation's id comes from the insert just above
                    ' and is read back by that id.
                    cmd1.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdRel = @nuevo"
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@nuevo", idrel)


                    Try
                        cn1.Open()
                        idrel = CLng(cmd1.ExecuteScalar)
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    ' A new relation is linked to the EjesEnRel and HabsEnRel rows with the fixed
                    ' id '1' so it has one axis and one skill entry from the start.
                    cmd1.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES ('1', @rel)"
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@rel", idrel)


                    Try
                        cn1.Open()
                        cmd1.ExecuteNonQuery()
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    cmd1.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES ('1', @rel)"
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@rel", idrel)


                    Try
                        cn1.Open()
                        cmd1.ExecuteNonQuery()
                        cn1.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    ' Returns one row per student and course for every course whose IdGrado
                    ' matches this pair's grade, so a student in two such courses appears twice.
                    cmd1.CommandText = "SELECT DISTINCT A.IdAlumno, R.IdCurso FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno INNER JOIN Cursos C ON R.IdCurso = C.IdCurso WHERE C.IdGrado = @grado"
                    cmd1.Parameters.Clear()
                    cmd1.Parameters.AddWithValue("@grado", dta.Rows(i).Item(1).ToString)

                    da1.SelectCommand = cmd1
                    Dim dtAlumnos As New DataTable

                    Try
                        da1.Fill(dtAlumnos)
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn1.Close()
                        Exit For
                    End Try

                    ' Each student gets a starting level row and a course link for the new
                    ' relation; a failure here ends the whole method with Exit Sub, skipping the
                    ' imports and the remaining pairs.
                    For Each dtrAl As DataRow In dtAlumnos.Rows

                        ' Starting values are Niv '1' and Prom '0', dated with the current day.
                        cmd1.CommandText = "INSERT INTO NivelAlumno(IdAlumno, Niv, Fecha, IdRel, Prom) VALUES (@id, '1', @fecha, @idrel, '0')"
                        cmd1.Parameters.Clear()
                        cmd1.Parameters.AddWithValue("@id", dtrAl("IdAlumno"))
                        cmd1.Parameters.AddWithValue("@fecha", Today())
                        cmd1.Parameters.AddWithValue("@idrel", idrel)  '-------------------> REL
                        Try
                            cn1.Open()
                            cmd1.ExecuteNonQuery()
                            cn1.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn1.Close()
                            Exit Sub
                        End Try

                        ' RelAlumCur gains one row per student, course and relation, which is why
                        ' the result queries below collapse it with select DISTINCT IdAlumno,
                        ' IdCurso.
                        cmd1.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@id, @cur, @idrel, '1')"
                        cmd1.Parameters.Clear()
                        cmd1.Parameters.AddWithValue("@id", dtrAl("IdAlumno"))
                        cmd1.Parameters.AddWithValue("@cur", dtrAl("IdCurso"))
                        cmd1.Parameters.AddWithValue("@idrel", idrel)  '-------------------> REL
                        Try
                            cn1.Open()
                            cmd1.ExecuteNonQuery()
                            cn1.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn1.Close()
                            Exit Sub
                        End Try
                    Next

                End If

                ' Workbooks are read from a Carga folder beside the running executable.
                Dim rutacur As String = Application.StartupPath & "\Carga"
                Dim rut As String = ""

                ' The file name is the subject and grade joined by a space, e.g. "Física 11.xlsx"
                ' in Carga\Unidad.
                rut = rutacur & "\Unidad\" & dta.Rows(i).Item(0).ToString & " " & dta.Rows(i).Item(1).ToString & ".xlsx"
                ' If the workbook is reported open, only a warning is shown and that import is
                ' skipped; otherwise the relation's existing units are marked inactive before the
                ' unit workbook is imported, and each import gets a fresh ProgressBar that no form
                ' displays.
                If Funciones.isFileOpen(rut) Then MsgBox("El libro está abierto, Por favor ciérrelo y vuelva a cargarlo", 48, "Atención") Else InactivarUnidadesDEasignatura(rutacn, idrel) : CargaBase.importar1(rutacn, rut, New ProgressBar, idrel, idA)

                ' Skill and summary workbooks follow the same naming and open-file check, from the
                ' Habilidad and Resumen folders.
                rut = rutacur & "/Habilidad/" & dta.Rows(i).Item(0).ToString & " " & dta.Rows(i).Item(1).ToString & ".xlsx"
                If Funciones.isFileOpen(rut) Then MsgBox("El libro está abierto, Por favor ciérrelo y vuelva a cargarlo", 48, "Atención") Else CargaBase.importarOAH(idrel, rutacn, rut, New ProgressBar)

                rut = rutacur & "/Resumen/" & dta.Rows(i).Item(0).ToString & " " & dta.Rows(i).Item(1).ToString & ".xlsx"
                If Funciones.isFileOpen(rut) Then MsgBox("El libro está abierto, Por favor ciérrelo y vuelva a cargarlo", 48, "Atención") Else CargaBase.importarResumen(rutacn, rut, New ProgressBar, idrel, idA)


            Next

        End If


    End Sub

    ''' <summary>
    ''' Marks every unit of one relation inactive in a single statement; the Finally block closes
    ''' the shared connection whether or not the update succeeds.
    ''' </summary>
    Public Shared Sub InactivarUnidadesDEasignatura(ByVal rutacn As String, ByVal idrel As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Unidades SET Activo = 0 WHERE IdRel = @idrel"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox("Se produjo un error al inactivar las unidades de la asignatura. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one student's given names through the shared connection; any failure shows a message
    ''' and returns an empty string.
    ''' </summary>
    Public Shared Function NombresDeAlumno(ByVal id As Integer, ByVal rutacn As String) As String


        Dim bd As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cmd.CommandText = "SELECT Nombres FROM Alumnos where IdAlumno = @id"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", id)
            ' The shared connection is opened only when closed, since another call may have left
            ' it open.
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' If no student has this id, ExecuteScalar returns Nothing and ToString throws, so the
            ' catch returns an empty string; a NULL value becomes DBNull, whose ToString is empty.
            bd = cmd.ExecuteScalar.ToString()
        Catch ex As Exception

            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return bd
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return bd

    End Function
    ''' <summary>
    ''' Same pattern as NombresDeAlumno, returning both surnames joined by one space.
    ''' </summary>
    Public Shared Function ApellidosDelAlumno(ByVal id As Integer, ByVal rutacn As String) As String


        Dim bd As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            ' MySQL CONCAT returns NULL when either surname is NULL, and that reaches the caller
            ' as an empty string.
            cmd.CommandText = "SELECT concat(ApellidoP, ' ', ApellidoM) FROM Alumnos where IdAlumno = @id"

            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            bd = cmd.ExecuteScalar.ToString
        Catch ex As Exception

            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return bd
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return bd

    End Function

    '########## DATOS OPTIMETRIA #####################

    Public Shared Function loadColegios(ByVal rutacn As String, ByVal IdPrueba As Long) As DataTable
        ' Builds the list of schools that have results for one test, read from course names.
        Dim bd As String = ""
        Dim bdd As String = ""
        Dim Datos As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' The school is taken as the last space-separated word of the course name, e.g. "4 Medio A
        ' Norte" gives "Norte"; the DISTINCT subquery counts a student once per course despite the
        ' repeated RelAlumCur rows.
        cmd.CommandText = "SELECT DISTINCT SUBSTRING_INDEX(C.Nombre,' ',-1) as Colegio FROM ResultadosCurr R INNER JOIN " &
                            "(select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " &
                            "PruebasCurr P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@id", IdPrueba)
        da.SelectCommand = cmd
        Try
            da.Fill(Datos)

        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' On a query error an empty table without columns is returned, so callers must not
            ' assume a Colegio column.
            Return Datos
        End Try

        Datos.DefaultView.Sort = "Colegio ASC"
        ' ToTable with True keeps distinct rows of the sorted view, giving one alphabetical row
        ' per school.
        Datos = Datos.DefaultView.ToTable(True, "Colegio")

        Return Datos
    End Function

    ''' <summary>
    ''' Lists the courses of one school that sat a test; the colegio argument must match the
    ''' last-word form produced by loadColegios.
    ''' </summary>
    Public Shared Function loadCursosDeColegiosPrueba(ByVal rutacn As String, ByVal IdPrueba As Long, ByVal colegio As String) As DataTable
        Dim bd As String = ""
        Dim bdd As String = ""
        Dim Datos As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' The course label is the first 11 characters of the course name, returned with IdCurso so
        ' courses sharing a label stay separate.
        cmd.CommandText = "SELECT DISTINCT SUBSTRING(C.Nombre,1,11) as Curso, C.IdCurso FROM ResultadosCurr R INNER JOIN " &
                            "(select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " &
                            "PruebasCurr P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id and SUBSTRING_INDEX(C.Nombre,' ',-1)=@colegio"
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@id", IdPrueba)
        cmd.Parameters.AddWithValue("@colegio", colegio)
        da.SelectCommand = cmd
        Try
            da.Fill(Datos)

        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Return Datos
        End Try

        Datos.DefaultView.Sort = "Curso ASC"
        ' Distinct over both label and id, sorted by label as text.
        Datos = Datos.DefaultView.ToTable(True, "Curso", "IdCurso")

        Return Datos
    End Function
    ''' <summary>
    ''' Returns one row per student of a course for a test, with rounded B, M and O counts, grade,
    ''' answer string and form.
    ''' </summary>
    Public Shared Function loadAlumnos2CursosDeColegiosPruebaordenPuntaje(ByVal rutacn As String, ByVal IdPrueba As Long, ByVal IdCurso As Long, ByVal Descuento As Integer) As DataTable
        Dim Datos As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Rendimiento is the rounded share of B among B+M+O, e.g. B=30, M=8, O=2 gives 3000/40 =
        ' 75; rows are ranked by it, highest first, then by name.
        cmd.CommandText = "SELECT DISTINCT Al.Nombre as Alumno,ROUND(R.B) as B,ROUND(R.M) as M,ROUND(R.O) as O,R.Nota as Nota, (ROUND((R.B*100)/(R.B+R.M+R.O),0)) as Rendimiento, R.Respuesta, R.Forma" &
                            " FROM ResultadosCurr R INNER JOIN" &
                            " (select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN" &
                            " PruebasCurr P ON P.IdPrueba = R.IdPrueba inner join Alumnos as Al on Al.IdAlumno=RA.IdAlumno WHERE P.IdPrueba = @id and RA.IdCurso=@IdCurso order by Rendimiento DESC, Al.Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IdPrueba)
        cmd.Parameters.AddWithValue("@IdCurso", IdCurso)
        da.SelectCommand = cmd
        Try
            da.Fill(Datos)
        Catch ex As Exception
            ' Errors leave whatever rows were filled, possibly none, and the table is returned
            ' anyway.
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return Datos
    End Function
    ''' <summary>
    ''' Gives the student count and mean Rendimiento of one course for a test, as a single-row
    ''' table.
    ''' </summary>
    Public Shared Function PromedioCursoColegioM(ByVal rutacn As String, ByVal IdPrueba As Long, ByVal IdCurso As Long, ByVal Descuento As Integer) As DataTable
        Dim Datos As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The inner query computes the same per-student Rendimiento as
        ' loadAlumnos2CursosDeColegiosPruebaordenPuntaje but keeps only name and score, so rows
        ' are distinct on that pair; the outer count and AVG summarise those rows, and AVG skips
        ' any NULL scores.
        cmd.CommandText = "select count(*) as Cantidad, avg(Rendimiento) as Rendimiento from 
        (SELECT DISTINCT Al.Nombre as Alumno, (ROUND((R.B*100)/(R.B+R.M+R.O),0)) as Rendimiento" &
                            " FROM ResultadosCurr R INNER JOIN" &
                            " (select DISTINCT IdAlumno, IdCurso from RelAlumCur) RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN" &
                            " PruebasCurr P ON P.IdPrueba = R.IdPrueba inner join Alumnos as Al on Al.IdAlumno=RA.IdAlumno WHERE P.IdPrueba = @id and RA.IdCurso=@IdCurso order by Al.Nombre) as AAA"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IdPrueba)
        cmd.Parameters.AddWithValue("@IdCurso", IdCurso)
        da.SelectCommand = cmd
        Try
            da.Fill(Datos)
        Catch ex As Exception
            ' A failed query returns an empty table, so callers reading row 0 must check
            ' Rows.Count first.
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return Datos
    End Function
End Class
