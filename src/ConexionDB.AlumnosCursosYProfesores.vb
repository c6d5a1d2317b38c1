' Reads and changes students, courses, teachers, subjects and grades in a MySQL database for the
' ConexionDB class. Every method points the shared cn connection and cmd command at the connection
' string passed in, then either fills a DataTable through the shared da adapter or opens cn,
' executes and closes it. Because cn, cmd and da are shared, each call overwrites the previous
' call's command text and connection string. Errors are shown to the user in a message box and not
' rethrown, so callers get an empty or partial result. addAlumnos also writes to the master
' database in rutamaster before the per-client database.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns IdGrado of a course the student is linked to through RelAlumCur. ExecuteScalar reads
    ''' only the first row, so a student in several courses gets whichever grade the server returns
    ''' first.
    ''' </summary>
    Public Shared Function loadGradoAlumno(ByVal rutacn As String, ByVal alumno As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim grado As Integer = 0

        cmd.CommandText = "SELECT C.IdGrado FROM Cursos C INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso WHERE R.IdAlumno = @alumno"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)

        Try
            cn.Open()

            ' When no link row exists, ExecuteScalar returns Nothing, which converts to 0. The
            ' caller then gets the same 0 it gets after an error.
            grado = cmd.ExecuteScalar()

            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return grado
    End Function

    ''' <summary>
    ''' Lists only students whose Activo is '1', with their course, grade and mail. A student linked
    ''' to two courses appears once per course, because DISTINCT covers the course name too.
    ''' </summary>
    Public Shared Function loadAlumnos(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT DISTINCT A.Rut AS Rut, A.Nombre AS Nombre, C.Nombre AS Curso, G.IdGrado, A.IdAlumno, A.Mail FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno INNER JOIN Cursos C ON R.IdCurso = C.IdCurso INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE A.Activo = '1' ORDER BY G.IdGrado ASC, C.Nombre ASC, A.Nombre ASC"

        ' No explicit Open is needed here. DataAdapter.Fill opens a closed connection itself and
        ' closes it again afterwards.
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Same join and order as loadAlumnos, but inactive students are kept and Activo is returned in
    ''' place of Mail, so the caller can tell them apart.
    ''' </summary>
    Public Shared Function loadAlumnosV(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT DISTINCT A.Rut AS Rut, A.Nombre AS Nombre, C.Nombre AS Curso, G.IdGrado, A.IdAlumno, A.Activo FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno INNER JOIN Cursos C ON R.IdCurso = C.IdCurso INNER JOIN Grados G ON C.IdGrado = G.IdGrado ORDER BY G.IdGrado ASC, C.Nombre ASC, A.Nombre ASC"

        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Active students of one course, sorted by name, with only rut and name. The value 0 or any
    ''' unknown IdCurso yields an empty table.
    ''' </summary>
    Public Shared Function loadAlumnos(ByVal rutacn As String, ByVal curso As Integer) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT A.Rut AS Rut, A.Nombre AS Nombre FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno WHERE R.IdCurso = @curso AND A.Activo = 1 ORDER BY A.Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)

        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns all teachers with their Admin column, sorted by name. There is no filter on any
    ''' active flag.
    ''' </summary>
    Public Shared Function loadProfesores(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Rut AS Rut, P.Nombre AS Nombre, P.IdProfesor, P.Admin FROM Profesores P ORDER BY P.Nombre ASC"

        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los profesores existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns distinct active subjects that are linked to at least one grade. It returns only id
    ''' and name, one row per subject.
    ''' </summary>
    Public Shared Function loadAsignaturas2(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT DISTINCT A.IdAsignatura, A.Nombre FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN Grados G ON G.IdGrado = R.IdGrado WHERE A.Activo = '1' ORDER BY A.Nombre ASC"

        Try
            ' Waits until the shared connection reports Closed (ConnectionState value 0) before
            ' this method opens it itself.
            While cn.State
            End While
            cn.Open()
            ' DataTable.Load consumes the reader here instead of going through da, so cn must be
            ' closed explicitly after the load.
            result.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Returns one row per subject and grade link, with grade name and type name. A subject linked
    ''' to three grades appears three times. A subject whose Tipo has no TipoAsignatura row is
    ''' dropped by the inner join.
    ''' </summary>
    Public Shared Function loadAsignaturas(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT A.Nombre AS Nombre, G.Nombre AS Grado, A.IdAsignatura, TA.Nombre as Tipo FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN Grados G ON R.IdGrado = G.IdGrado inner join TipoAsignatura as TA on TA.IdTipo=A.Tipo WHERE A.Activo = '1' ORDER BY G.IdGrado ASC, A.Nombre ASC"

        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Grado is the fixed text 'a' on every row. The grouping collapses the per-grade rows to one
    ''' per subject, ordered by its lowest grade. Inactive subjects are included.
    ''' </summary>
    Public Shared Function loadAsignaturasV(ByVal rutacn As String) As DataTable
        Dim result = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT A.Nombre AS Nombre, 'a' AS Grado, A.IdAsignatura, A.Activo FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN Grados G ON R.IdGrado = G.IdGrado GROUP BY A.IdAsignatura, A.Nombre, A.Activo ORDER BY MIN(G.IdGrado) ASC, A.Nombre ASC"

        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Always returns a DataSet with two tables. Passing 0 fills only table 0 with every grade.
    ''' Otherwise table 0 holds the grades not yet linked to the subject and table 1 holds those
    ''' already linked. For example, with grades 1 to 4 and links to 2 and 3, table 0 gets 1 and 4
    ''' and table 1 gets 2 and 3.
    ''' </summary>
    Public Shared Function loadGrados(ByVal rutacn As String, ByVal asignatura As Integer) As DataSet
        Dim result As New DataSet
        ' Both tables are created up front, so callers can index Tables(1) even when only table 0
        ' gets filled.
        result.Tables.Add()
        result.Tables.Add()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If asignatura = 0 Then

            cmd.CommandText = "SELECT G.Nombre, G.IdGrado FROM Grados G ORDER BY G.IdGrado ASC"
            da.SelectCommand = cmd
            Try
                da.Fill(result.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' Returning here hands back whatever has been filled so far, which can be empty
                ' tables.
                Return result
            End Try
        Else
            cmd.CommandText = "SELECT G.Nombre, G.IdGrado FROM Grados G WHERE G.IdGrado NOT IN (SELECT R.IdGrado FROM RelAsigGrad R WHERE R.IdAsignatura = @asignatura) ORDER BY G.IdGrado ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asignatura", asignatura)

            da.SelectCommand = cmd
            Try
                da.Fill(result.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                Return result
            End Try

            ' The parameter is rebuilt because Parameters was cleared for the previous query and
            ' the same name is reused.
            cmd.CommandText = "SELECT G.Nombre, G.IdGrado FROM Grados G WHERE G.IdGrado IN (SELECT R.IdGrado FROM RelAsigGrad R WHERE R.IdAsignatura = @asignatura) ORDER BY G.IdGrado ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asignatura", asignatura)

            da.SelectCommand = cmd
            Try
                da.Fill(result.Tables(1))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                Return result
            End Try
        End If

        Return result
    End Function
    ''' <summary>
    ''' Deletes every course row. The overload below takes an id as its first argument to delete a
    ''' single course.
    ''' </summary>
    Public Shared Sub delCursos(ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Cursos"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one course by IdCurso. An unknown id deletes nothing and raises no error.
    ''' </summary>
    Public Shared Sub delCursos(ByVal curso As Integer, ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Cursos WHERE IdCurso = @curso"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar el curso seleccionado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every student row in the database named by rutacn. Master database rows are not
    ''' touched.
    ''' </summary>
    Public Shared Sub delAlumnos(ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Alumnos"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar los alumnos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes one student by IdAlumno. RelAlumCur and NivelAlumno rows are not removed by this
    ''' statement.
    ''' </summary>
    Public Shared Sub delAlumnos(ByVal alumno As Integer, ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Alumnos WHERE IdAlumno = @alumno"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar el alumno seleccionado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every teacher row. The overload below deletes one teacher by IdProfesor.
    ''' </summary>
    Public Shared Sub delProfesores(ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Profesores"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar los profesores existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    Public Shared Sub delProfesores(ByVal profesor As Integer, ByVal rutacn As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Profesores WHERE IdProfesor = @profesor"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@profesor", profesor)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar el profesor seleccionado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Adds a course only if no course has the same name. The check and the insert use separate
    ''' connections, so the check is a count query and not a constraint.
    ''' </summary>
    Public Shared Sub addCursos(ByVal nombre As String, ByVal grado As Integer, ByVal rutacn As String)
        Dim existe As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Try
            cmd.CommandText = "SELECT COUNT(*) from Cursos Where (Nombre = @nombre)"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cn.Open()
            existe = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            ' A failed check aborts the method before any insert is tried.
            MsgBox(ErrorToString & "", MsgBoxStyle.Information, "Error")
            Exit Sub
        End Try
        ' A count of 1 or more means the name is taken. The user is told, and nothing is inserted.
        If existe > 0 Then
            MsgBox("El nombre del curso ya ha sido ingresado. Intente nuevamente con otro nombre.", MsgBoxStyle.Information, "Doble Ingreso")
            Exit Sub
        End If
        cmd.CommandText = "INSERT INTO Cursos(Nombre, IdGrado) VALUES (@nombre, @grado)"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@grado", grado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el curso en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the new IdAlumno (the existing one when the rut is already stored), 0 when a step
    ''' fails, -1 when Funciones.verRut rejects the rut and -2 when the email already belongs to a
    ''' different rut in the master database. Each insert below commits on its own, so a failure
    ''' part-way leaves the rows already written.
    ''' </summary>
    Public Shared Function addAlumnos(ByVal rut As String, ByVal nombre As String, ByVal niveles As DataGridView, ByVal curso As Integer, _
                                      ByVal rutacn As String, ByVal email As String, ByVal cliente As Long, ByVal web As Boolean) As Long
        ' result is used only on the fallback path where the local insert fails. Every other path
        ' returns idAlumno, or the default 0 through Exit Function.
        Dim result As Long = 0
        If Not Funciones.verRut(rut) Then
            Return -1
        End If
        Dim idAlumno As Long = 0
        ' With web set, the student is first registered in the master database under rutamaster,
        ' with a generated 10-character password, and then linked to the client.
        If web Then
            cn.ConnectionString = rutamaster
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "INSERT INTO Alumnos(Rut,Correo,Pass) VALUES (@Rut,@Correo,@Pass)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Rut", rut)
            cmd.Parameters.AddWithValue("@Correo", email)
            cmd.Parameters.AddWithValue("@Pass", CargaBase.generaClave(10))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                ' After a successful master insert, the id is looked up again by rut rather than
                ' read from the insert.
                cmd.CommandText = "SELECT IdAlumno FROM Alumnos WHERE Rut = @Rut"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Rut", rut)
                cn.Open()
                idAlumno = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                ' Reached when the master insert fails. If the email exists there, the row is
                ' accepted only when it also has this rut. If the email is unknown, idAlumno stays
                ' 0, so no client link is made and the local insert still runs.
                cn.Close()
                cmd.CommandText = "SELECT COUNT(*) FROM Alumnos WHERE Correo = @Correo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Correo", email)
                cn.Open()
                Dim existe As Integer = cmd.ExecuteScalar
                If existe > 0 Then
                    cn.Close()
                    cmd.CommandText = "SELECT IdAlumno FROM Alumnos A WHERE Correo = @Correo AND Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Correo", email)
                    cmd.Parameters.AddWithValue("@Rut", rut)
                    cn.Open()
                    idAlumno = cmd.ExecuteScalar
                    cn.Close()
                    ' The email exists under another rut, so the method stops with -2. Finally
                    ' still runs, but skips the link because idAlumno is below 1.
                    If idAlumno < 1 Then
                        Return -2
                    End If
                Else
                    cn.Close()
                End If
            Finally
                ' Runs after both the success path and the reused-row path. It links the master
                ' student to cliente only when RelAlumClien has no such pair yet, so repeated
                ' calls do not duplicate the link.
                If idAlumno > 0 Then
                    cmd.CommandText = "SELECT COUNT(*) FROM RelAlumClien WHERE IdAlumno = @IdAlumno AND IdCliente = @IdCliente"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@IdAlumno", idAlumno)
                    cmd.Parameters.AddWithValue("@IdCliente", cliente)
                    cn.Open()
                    Dim existe As Integer = cmd.ExecuteScalar
                    If existe < 1 Then
                        cn.Close()
                        ' The @IdAlumno and @IdCliente parameters from the count query are still
                        ' in place and are reused by this insert.
                        cmd.CommandText = "INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)"
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Else
                        cn.Close()
                    End If

                End If
            End Try
        End If

        ' The shared cn and cmd are switched from the master database to the per-client database
        ' here. From this point on, idAlumno is replaced by the local id.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO Alumnos(Rut, Nombre, Mail) VALUES (@rut, @nombre, @mail)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@mail", email)
        ' If the local insert fails, the existing student with this rut is looked up and returned
        ' without adding course links or levels.
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' LastInsertedId gives the auto-increment key generated by this insert on the same
            ' connection.
            idAlumno = cmd.LastInsertedId
            cn.Close()
        Catch ex As Exception
            cn.Close()
            cmd.CommandText = "SELECT A.IdAlumno FROM Alumnos A WHERE Rut = @Rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Rut", rut)
            cn.Open()
            ' When no local row has this rut, ExecuteScalar returns Nothing, which converts to 0.
            result = cmd.ExecuteScalar
            cn.Close()
            Return result
        End Try

        ' Reads the new id back from the table, which confirms the row exists before the links
        ' below are written.
        cmd.CommandText = "SELECT IdAlumno FROM Alumnos WHERE IdAlumno = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", idAlumno)
        Try
            cn.Open()
            idAlumno = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Function
        End Try

        ' Each grid row becomes one RelAlumCur row for the given course. Cell 1 supplies IdRel and
        ' cell 3 supplies IdNivel, so the grid's column layout must keep those positions.
        For Each niv As DataGridViewRow In niveles.Rows
            cmd.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@alumno, @curso, @rel, @niv)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alumno", idAlumno)
            cmd.Parameters.AddWithValue("@curso", curso)
            ' Cell values are passed as they are, with no conversion, so an empty cell is sent as
            ' its raw value.
            cmd.Parameters.AddWithValue("@rel", niv.Cells(1).Value)
            cmd.Parameters.AddWithValue("@niv", niv.Cells(3).Value)

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Function
            End Try
        Next

        Dim dat As New DataTable
        ' Finds every subject link (IdRel) belonging to the grade of the chosen course. For
        ' example, course 5 in grade 2 with three subjects linked to grade 2 yields three IdRel
        ' values.
        cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Grados G ON R.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
        da.SelectCommand = cmd

        Try
            da.Fill(dat)
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Function
        End Try

        For Each fila As DataRow In dat.Rows
            ' Each subject link starts the student at level '1', with today's server date and an
            ' average of '0'.
            cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@alumno, @rel, '1', CURDATE(), '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alumno", idAlumno)
            cmd.Parameters.AddWithValue("@rel", fila(0))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Function
            End Try
        Next
        ' Reached only when every link and level insert has succeeded. Earlier failures leave the
        ' rows already inserted in place.
        Return idAlumno
    End Function

End Class
