Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB


    ''' <summary>
    ''' Returns -1 for an invalid rut and 0 when a step fails. Otherwise it returns the local id,
    ''' or the master id when web is True and the teacher was new to the school.
    ''' </summary>
    Public Shared Function addProfesores(ByVal rut As String, ByVal nombre As String, ByVal rutacn As String, ByVal idcl As Long, ByVal correo As String, ByVal web As Boolean) As Integer
        addProfesores = 0
        ' -1 keeps an invalid rut apart from the 0 used for database failures.
        If Not Funciones.verRut(rut) Then
            addProfesores = -1
            Exit Function
        End If

        Dim cuenta As Integer = 0 ' Variable auxiliar para saber si existe o no el registro, y obtener el id respectivo

        Try ' Intenta consultar la tabla Profesores del cliente para saber si ya tiene el registro. Si es así, utiliza el id para el resto de operaciones.
            ' cn stays closed between steps, so its connection string can be swapped for the
            ' school or master base.
            cn.Close()
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandText = "SELECT P.IdProfesor FROM Profesores P WHERE P.Rut = @Rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Rut", rut)
            cn.Open()
            ' When no row matches, ExecuteScalar yields Nothing, which becomes 0, so the code goes
            ' on to the insert branch.
            cuenta = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Exit Function
        End Try

        If cuenta > 0 Then ' Si existe el registro en la base del cliente, obtiene el id del profesor y lo retorna
            cn.Open()
            ' cmd still holds the Rut lookup, so running it again returns the same id. This call
            ' has no Try, so a failure here propagates to the caller.
            addProfesores = cmd.ExecuteScalar
            cn.Close()

        Else ' Si no existe, lo crea

            cn.ConnectionString = rutacn
            cmd.Connection = cn
            ' 999999 seconds is about 11.6 days, so in practice a slow statement is not cut off.
            cmd.CommandTimeout = 999999 ' Aumentar el tiempo de timeout
            cmd.CommandText = "INSERT INTO Profesores(Rut, Nombre) VALUES (@rut, @nombre)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@rut", rut)
            cmd.Parameters.AddWithValue("@nombre", nombre)

            Try ' Se intenta agregar el profesor a la tabla Profesores del cliente
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox("Se produjo un error al registrar al profesor en la base. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Exit Function
            End Try

            ' Si no hubo problemas, obtiene el id del profesor creado
            cn.Close()
            cmd.CommandText = "SELECT P.IdProfesor FROM Profesores P WHERE P.Rut = @Rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Rut", rut)
            Try
                cn.Open()
                addProfesores = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox("Se produjo un error al registrar al profesor en la base. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Exit Function
            End Try


            If web Then ' Si la institución tiene plan web, registra al profesor en la base maestra

                cuenta = 0 ' Resetea la variable auxiliar para la base maestra

                ' Consulta la tabla Profesores de la base maestra para saber si ya tiene el registro. Si es así, utiliza el id para el resto de operaciones.
                cn.ConnectionString = rutamaster
                cmd.Connection = cn
                cmd.CommandTimeout = 999999
                cmd.CommandText = "SELECT P.IdProfesor FROM Profesores P WHERE P.Rut = @rut"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@rut", rut)

                Try
                    cn.Open()
                    ' A missing master row also gives 0 and leads to the insert branch.
                    cuenta = CLng(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al obtener el registro del profesor desde la base maestra. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Function
                End Try

                ' From here on addProfesores holds the master id, and that id is used for the link
                ' to the client, not the local one.
                If cuenta > 0 Then ' Si ya existía el registro en la base maestra, reemplaza el id que existe en la base maestra por el id que debe usarse para el profesor

                    addProfesores = cuenta

                Else ' Si no existía el registro, lo crea

                    ' cn still points at the master base set above.
                    cmd.Connection = cn
                    cmd.CommandTimeout = 999999
                    cmd.CommandText = "INSERT INTO Profesores(Rut, Correo, Pass) VALUES (@rut, @correo, @pass)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@rut", rut)
                    cmd.Parameters.AddWithValue("@correo", correo)
                    cmd.Parameters.AddWithValue("@pass", CargaBase.generaClave(10))

                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al registrar al profesor en la base maestra. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        Exit Function
                    End Try

                    ' Si no hubo problemas, obtiene el id del profesor en la base maestra
                    cmd.CommandText = "SELECT P.IdProfesor FROM Profesores P WHERE P.Rut = @rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@rut", rut)
                    Try
                        cn.Open()
                        addProfesores = CLng(cmd.ExecuteScalar)
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al obtener el registro del profesor desde la base maestra. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        Exit Function
                    End Try

                End If

                ' Finalmente, crea la relación entre el profesor y el cliente
                cmd.CommandText = "INSERT INTO RelProfClien(IdProfesor,IdCliente) VALUES (@prof,@clien)"
                cmd.Parameters.Clear()
                ' Holds the master id, either the one found or the one just created.
                cmd.Parameters.AddWithValue("@prof", addProfesores)
                cmd.Parameters.AddWithValue("@clien", idcl)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al asociar el registro del profesor a la institución en la base maestra. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    addProfesores = 0 ' Por si acaso asigna un 0 para que se detenga la carga
                    Exit Function
                End Try

            End If

        End If

    End Function

    Public Shared Sub addAsignaturas(ByVal nombre As String, ByVal grados As ListBox, ByVal rutacn As String, ByVal idTipo As Integer)

        Dim disp As DataRowView

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999 ' Aumentar el tiempo de timeout
        cmd.CommandText = "INSERT INTO Asignaturas(Nombre, Tipo) VALUES (@nombre, @Tipo)" ' Crea la asignatura
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@Tipo", idTipo)

        Dim idasig As Integer ' Variable para almacenar el id de la asignatura creada
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            idasig = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' Obtener el id de la asignatura creada:
        ' The new subject's id comes from the insert above and is read back by that id.
        cmd.CommandText = "SELECT IdAsignatura FROM Asignaturas WHERE IdAsignatura = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", idasig)
        Try
            cn.Open()
            idasig = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' Registrar las relaciones de la asignatura con los grados
        For Each disp In grados.Items
            cmd.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (@asignatura, @grado)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asignatura", idasig)
            cmd.Parameters.AddWithValue("@grado", disp.Item(1))

            Dim idasigrad As Long = 0
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                idasigrad = cmd.LastInsertedId
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            ' Obtener el id de la asignación recién creada
            ' As with the subject id, it comes from the insert above and is read back by that id.
            cmd.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdRel = @nuevo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nuevo", idasigrad)
            Try
                cn.Open()
                idasigrad = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            ' Crear la relación de la asignatura-ciclo con el eje por defecto
            cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES ('1', @rel)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@rel", idasigrad)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            ' Crear la relación de la asignatura-ciclo con la habilidad por defecto
            cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES ('1', @rel)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@rel", idasigrad)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            ' Los alumnos de los cursos del grado también deben ser registrados en la tabla de historial de niveles y en la tabla RelAlumCur para la nueva asignatura
            cmd.CommandText = "SELECT DISTINCT A.IdAlumno, R.IdCurso FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno INNER JOIN Cursos C ON R.IdCurso = C.IdCurso WHERE C.IdGrado = @grado"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@grado", disp.Item(1))
            da.SelectCommand = cmd
            Dim temp As New DataTable
            Try
                ' The adapter opens and closes cn itself, and temp is filled before the inserts
                ' below, so rows added in this loop are not read back.
                da.Fill(temp)
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try

            For Each dr As DataRow In temp.Rows
                ' Each enrolled student starts at level 1 with average 0, dated today with no time
                ' part.
                cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, Niv, Fecha, IdRel, Prom) VALUES (@id, '1', @fecha, @idrel, '0')"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", dr.Item("IdAlumno"))
                cmd.Parameters.AddWithValue("@fecha", Today)
                cmd.Parameters.AddWithValue("@idrel", idasigrad)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                cmd.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@id, @cur, @idrel, '1')"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", dr.Item("IdAlumno"))
                cmd.Parameters.AddWithValue("@cur", dr.Item("IdCurso"))
                cmd.Parameters.AddWithValue("@idrel", idasigrad)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear la asignatura en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies the test-type link of idpruebaselect onto idpruebanueva. Returns False after showing
    ''' a message if either step fails.
    ''' </summary>
    Public Shared Function addrelTest(ByVal rutacn As String, ByVal idpruebaselect As Long, ByVal idpruebanueva As Long) As Boolean
        Dim long1 As Long = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' When the source test has no RelTest row, long1 stays 0 and the new test is linked to
        ' type 0. With several rows, only the first row's value is copied.
        cmd.CommandText = "SELECT IdTipoTest FROM RelTest WHERE IdPrueba = @prueba"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prueba", idpruebaselect)

        Try
            cn.Open()
            long1 = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try

        cmd.CommandText = "INSERT INTO RelTest(IdTipoTest, IdPrueba) VALUES (@tipo, @prueba)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@tipo", long1)
        cmd.Parameters.AddWithValue("@prueba", idpruebanueva)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
        Return True
    End Function

End Class
