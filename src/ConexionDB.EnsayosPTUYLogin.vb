' Runs the MySQL queries behind test essays (Ensayos tables), their PTU areas and skills,
' correction years, logins and manager client lists. Every method points cn at the rutacn it is
' given, binds cmd to cn, replaces cmd's text and parameters, and then either opens, executes and
' closes cn itself or hands cmd to da.Fill. Since cmd is shared between all methods, each one must
' set its own text and parameters before running, and two calls must not run at once. Insert
' methods report failure through their return value; the update, delete and read methods show a
' message box instead.
Imports MySql.Data.MySqlClient


Partial Public Class ConexionDB

#Region "August"

    ''' <summary>
    ''' Inserts a visible (Visible = 1) area with the trimmed name under IdEjes. It returns the rows
    ''' affected by ExecuteNonQuery, so 1 on success, or 0 when opening or executing throws, because
    ''' the exception is swallowed.
    ''' </summary>
    Public Shared Function addAreaPTU(ByVal rutacn As String, ByVal nombre As String, ByVal IdEjes As String) As Integer
        Dim result As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis add
        cmd.CommandTimeout = 999999
        cmd.CommandText = "Insert into AreasPTU (Nombre, Visible, IdEjes) Values (@Nombre, 1, @IdEjes)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", nombre.Trim())
        cmd.Parameters.AddWithValue("@IdEjes", IdEjes)
        Try
            cn.Open()
            result = cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the new IdHabilidades, or 0 on failure. The rows-affected count from the insert is
    ''' at once replaced by LastInsertedId. If the insert throws, result is still 0 and the jump to
    ''' A returns it without running the read-back.
    ''' </summary>
    Public Shared Function addHabilidadPTU(ByVal rutacn As String, ByVal nombre As String, ByVal IdEnsayo As String) As Integer
        Dim result As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis add
        cmd.CommandTimeout = 999999
        cmd.CommandText = "Insert into HabilidadesPTU (Nombre, Visible, IdEnsayo) Values (@Nombre, 1, @IdEnsayo)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", nombre.Trim())
        cmd.Parameters.AddWithValue("@IdEnsayo", IdEnsayo)
        Try
            cn.Open()
            result = cmd.ExecuteNonQuery()
            result = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            GoTo A
        End Try

        ' The read-back confirms the row exists under the new id. Under implicit conversion a
        ' missing row gives Nothing, which becomes 0.
        cmd.CommandText = "SELECT IdHabilidades FROM HabilidadesPTU WHERE IdHabilidades = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", result)
        Try
            cn.Open()
            ' If the insert worked but this read fails, result is set back to 0.
            result = cmd.ExecuteScalar()

            cn.Close()
        Catch ex As Exception
            result = 0
            cn.Close()
        End Try
A:
        Return result
    End Function

    ''' <summary>
    ''' Creates an essay in Ensayos &amp; tipo and links it to subjects in DistEnsayos &amp; tipo.
    ''' It returns -1 if an essay with this exact name already exists, 0 if the insert fails, and
    ''' otherwise the new IdEnsayo. The IdEnsayo is returned even when linking stops part way.
    ''' </summary>
    Public Shared Function addEnsayosSinConv(ByVal rutacn As String, ByVal nombre As String, ByVal c1 As Integer, ByVal c2 As Integer, ByVal asig As DataTable, ByVal tipo As String) As Integer
        Dim result As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis add
        cmd.CommandTimeout = 999999
        ' MAX over an absent name yields NULL. Converting that DBNull to Integer throws, so the
        ' "no such name" case normally ends in the Catch with result = 0 rather than passing the
        ' check below.
        cmd.CommandText = "SELECT MAX(IdEnsayo) FROM Ensayos" & tipo & " Where Nombre=@nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        Try
            cn.Open()
            result = cmd.ExecuteScalar()
            cn.Close()
            ' Any existing id, for example 14, makes result -1 and skips both the insert and the
            ' linking.
            If result > 0 Then
                result = -1
                GoTo A
            End If
        Catch ex As Exception
            result = 0
            cn.Close()
        End Try
        If result < 1 Then
            ' SIMCE essays store C1 and C2. Every other tipo stores a fixed NumPreg of '80', and
            ' c1 and c2 are still bound but not referenced by that text.
            If tipo = "SIMCE" Then
                cmd.CommandText = "INSERT INTO Ensayos" & tipo & "(Nombre, C1, C2) VALUES (@Nombre, @c1, @c2)"
            Else
                cmd.CommandText = "INSERT INTO Ensayos" & tipo & "(Nombre, NumPreg) VALUES (@Nombre, '80')"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@c1", c1)
            cmd.Parameters.AddWithValue("@c2", c2)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                result = CInt(cmd.LastInsertedId)
                cn.Close()
            Catch ex As Exception
                cn.Close()
                ' Reached when the insert throws. result is still 0 here, so the caller gets 0 and
                ' no links are written.
                GoTo A
            End Try
            ' The new id is taken from the insert itself and then read back by that id.
            cmd.CommandText = "SELECT IdEnsayo FROM Ensayos" & tipo & " WHERE IdEnsayo = " & result
            Try
                cn.Open()
                result = cmd.ExecuteScalar()
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
        End If
        ' Each row of asig supplies its id in column 0. For SIMCE that value is inserted directly
        ' as IdRel, and a failed insert just ends the loop.
        For i = 0 To asig.Rows.Count - 1
            cmd.CommandText = "INSERT INTO DistEnsayos" & tipo & "(IdEnsayo, IdRel) VALUES (@ensayo, @rel)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", result)
            If tipo = "SIMCE" Then
                cmd.Parameters.AddWithValue("@rel", asig.Rows(i)(0).ToString())
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    Exit For
                End Try
            Else
                ' For other tipos, the subject in column 0 is expanded to grades 9 to 12. Each
                ' grade's IdRel is looked up in RelAsigGrad, and a link is inserted only when one
                ' is found. Example: 2 subjects, each present in all four grades, give 8
                ' DistEnsayos rows. A missing grade yields Nothing, which becomes 0, and is
                ' skipped.
                For j = 9 To 12
                    Dim IdRel As Integer = 0
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R WHERE R.IdAsignatura = @asig AND R.IdGrado = @grado"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@asig", asig.Rows(i)(0).ToString())
                    cmd.Parameters.AddWithValue("@grado", j)
                    Try
                        cn.Open()
                        IdRel = cmd.ExecuteScalar()
                        cn.Close()
                    Catch ex As Exception
                        cn.Close()
                        ' A failed lookup or insert ends the whole method. The essay row already
                        ' written stays, and its id is returned.
                        GoTo A
                    End Try

                    If IdRel > 0 Then
                        cmd.CommandText = "INSERT INTO DistEnsayos" & tipo & "(IdEnsayo, IdRel) VALUES (@ensayo, @rel)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@ensayo", result)
                        cmd.Parameters.AddWithValue("@rel", IdRel)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            cn.Close()
                            GoTo A
                        End Try
                    End If
                Next
            End If
        Next
A:
        Return result
    End Function

    ''' <summary>
    ''' Renames the essay with IdEnsayo = ensayo. Only for SIMCE are C1 and C2 also overwritten;
    ''' other tipos ignore the bound c1 and c2. Errors are shown to the user rather than returned.
    ''' </summary>
    Public Shared Sub updateEnsayos(ByVal rutacn As String, ByVal nombre As String, ByVal c1 As Integer, ByVal c2 As Integer, ByVal tipo As String, ByVal ensayo As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis update
        cmd.CommandTimeout = 999999
            If tipo = "SIMCE" Then
                cmd.CommandText = "UPDATE Ensayos" & tipo & " SET Nombre = @Nombre, C1 = @c1, C2 = @c2 WHERE IdEnsayo = @ensayo"
            Else
                cmd.CommandText = "UPDATE Ensayos" & tipo & " SET Nombre = @Nombre WHERE IdEnsayo = @ensayo"
            End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", nombre)
        cmd.Parameters.AddWithValue("@c1", c1)
        cmd.Parameters.AddWithValue("@c2", c2)
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar el ensayo. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lists the tests in Pruebas &amp; tipo belonging to essay id, sorted by name. da.Fill opens
    ''' and closes cn itself. On error the message is shown and an empty table is returned.
    ''' </summary>
    Public Shared Function getPruebas(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Nombre, P.IdPrueba FROM Pruebas" & tipo & " P WHERE IdEnsayo = @id ORDER BY P.Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las pruebas asociadas al ensayo seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    Public Shared Function getAsig(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        ' Subjects are reached through RelAsigGrad, because DistEnsayos stores IdRel, not the
        ' subject. DISTINCT collapses the up to four per-grade links written by addEnsayosSinConv
        ' into one row per subject.
        cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAsignatura FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN DistEnsayos" & tipo & " D ON R.IdRel = D.IdRel WHERE D.IdEnsayo = @id ORDER BY A.Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas asociadas al ensayo seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes only the row in Ensayos &amp; tipo. This statement does not touch DistEnsayos or
    ''' Pruebas.
    ''' </summary>
    Public Shared Sub delEnsayo(ByVal rutacn As String, ByVal tipo As String, ByVal id As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis delete
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Ensayos" & tipo & " WHERE IdEnsayo = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al eliminar el ensayo seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns each correction year recorded in AnnoPSU for the essay once, in ascending order. The
    ''' PTU version below is identical except that it reads AnnoPTU.
    ''' </summary>
    Public Shared Function loadAñoPSU(ByVal rutacn As String, ByVal ensayo As Integer) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT A.Anno FROM AnnoPSU A WHERE A.IdEnsayo = @ensayo ORDER BY A.Anno ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los años de corrección PSU existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    Public Shared Function loadAñoPTU(ByVal rutacn As String, ByVal ensayo As Integer) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT A.Anno FROM AnnoPTU A WHERE A.IdEnsayo = @ensayo ORDER BY A.Anno ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los años de corrección PTU existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Picks one of three queries by tipo, and an empty table means no match. "Administrador"
    ''' matches a client by IdCliente and Pass. "Interno" matches a professor by Rut alone. Any
    ''' other value, including the default "", matches a professor by Correo (passed in rut) and
    ''' Pass, and returns one row per linked client with that client's feature flags, ordered by
    ''' client name.
    ''' </summary>
    Public Shared Function checkLogin(ByVal rutacn As String, ByVal rut As String, Optional ByVal pass As String = "", Optional ByVal tipo As String = "") As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        If tipo = "Administrador" Then
            cmd.CommandText = " SELECT C.IdCliente, C.Nombre, C.Pass, C.Activo FROM Clientes C WHERE C.IdCliente = @rut AND C.Pass = @pass"
        ElseIf tipo = "Interno" Then
            cmd.CommandText = " SELECT P.IdProfesor, P.Nombre, P.Admin FROM Profesores P WHERE P.Rut = @rut"
        Else
            cmd.CommandText = " SELECT P.IdProfesor, P.Rut, R.IdCliente, C.Pass, C.Activo, C.Curr, C.PSU, C.SIMCE, C.PME, C.Enc, C.Test, C.Full, C.Nombre, C.Remedial, C.Planificador, C.TP, C.PTU, C.Online, C.Universitario FROM Profesores P INNER JOIN RelProfClien R ON R.IdProfesor = P.IdProfesor INNER JOIN Clientes C ON R.IdCliente = C.IdCliente WHERE P.Correo = @rut AND P.Pass = @pass ORDER BY C.Nombre"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        cmd.Parameters.AddWithValue("@pass", pass)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al iniciar sesión. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Matches a professor by both Rut and Pass. The tipo argument is not used.
    ''' </summary>
    Public Shared Function checkLogin2(ByVal rutacn As String, ByVal rut As String, Optional ByVal pass As String = "", Optional ByVal tipo As String = "") As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = " SELECT P.IdProfesor, P.Nombre, P.Admin FROM Profesores P WHERE P.Rut = @rut AND P.Pass = @pass"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        cmd.Parameters.AddWithValue("@pass", pass)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al iniciar sesión. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the clients tied to manager IdMan directly (RelManagerCliente) or through
    ''' RelManSubCliente. UNION drops a client listed in both. The join with Manager, limited to
    ''' IdMan, means an IdMan absent from Manager yields no rows even if relation rows exist. Newest
    ''' IdCliente comes first.
    ''' </summary>
    Public Shared Function CargarClientes(ByVal rutacn As String, ByVal IdMan As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = " SELECT Rut, C.IdCliente, C.Pass, C.Activo, C.Curr, C.PSU, C.SIMCE, C.PME, C.Enc, C.Test, C.Full, C.Nombre, C.Remedial, C.Planificador, C.TP, C.PTU, C.Online, C.Universitario" _
        & " FROM Clientes C , Manager" _
        & " WHERE Manager.IdManager=@IdMan and  C.IdCliente in (select IdCliente as id from RelManagerCliente where IdManager=@IdMan union select IdCliente as id FROM RelManSubCliente where IdManager=@IdMan) order by C.IdCliente DESC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@IdMan", IdMan)
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar clientes. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Lists non-PME axes (PME = '0') with IdEje above 1, one row per axis and subject pair. An
    ''' axis linked to several grades of the same subject appears once because of DISTINCT. This
    ''' text has no placeholders, so whatever parameters cmd still holds are left in place.
    ''' </summary>
    Public Shared Function loadEjes(ByVal rutacn As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Nombre AS Eje, E.IdEje, A.Nombre AS Asignatura, A.IdAsignatura, E.Activo FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE E.IdEje > 1 AND E.PME = '0' ORDER BY Asignatura ASC, Eje ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    Public Shared Function loadEjesPME(ByVal rutacn As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        ' Produces the same seven columns as loadHabPME (Tipo, Indicador, Id, Ensayo,
        ' IdAsignatura, Activo, Tipo2), so rows of both line up column for column. Tipo2 is 1 here
        ' and 3 there.
        cmd.CommandText = "SELECT DISTINCT 'Eje' as 'Tipo', E.Nombre AS 'Indicador', E.IdEje AS 'Id', EN.Nombre AS Ensayo, R.IdAsignatura, E.Activo, CAST('1' AS SIGNED) AS 'Tipo2' FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel INNER JOIN DistEnsayosPME DIST ON R.IdRel = DIST.IdRel INNER JOIN EnsayosPME EN ON EN.IdEnsayo = DIST.IdEnsayo WHERE E.IdEje > 1 AND E.PME=1 ORDER BY Ensayo ASC, 'Indicador' ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes PME existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    Public Shared Function loadHabPME(ByVal rutacn As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT 'Habilidad' as Tipo, H.Nombre AS 'Indicador', H.IdHabilidad AS 'Id', EN.Nombre AS Ensayo, R.IdAsignatura, H.Activo, CAST('3' AS SIGNED) AS 'Tipo2' FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER JOIN RelAsigGrad R ON HR.IdRel = R.IdRel INNER JOIN DistEnsayosPME DIST ON R.IdRel = DIST.IdRel INNER JOIN EnsayosPME EN ON EN.IdEnsayo = DIST.IdEnsayo  WHERE H.IdHabilidad > 1 AND H.PME=1 ORDER BY Ensayo ASC, 'Indicador' ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Las Habilidades PME existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Unlike loadEjes, this keeps axes of every PME value and returns Visible instead of Activo
    ''' and IdAsignatura.
    ''' </summary>
    Public Shared Function loadEjesV(ByVal rutacn As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Nombre AS Eje, E.IdEje, A.Nombre AS Asignatura, E.Visible FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE E.IdEje > 1 ORDER BY Asignatura ASC, Eje ASC"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return result
    End Function

    Public Shared Function loadEshPrincipalTodosPTU(ByVal rutacn As String, ByVal IdEnsayo As Integer, ByVal Tipo As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        ' Tipo is both the id-column suffix and the table prefix. Example: "Habilidades" with
        ' IdEnsayo 7 gives SELECT DISTINCT E.IdHabilidades, E.Nombre, E.Visible FROM
        ' HabilidadesPTU E WHERE E.IdEnsayo = 7, the same column addHabilidadPTU reads back.
        cmd.CommandText = "SELECT DISTINCT E.Id" & Tipo & ", E.Nombre, E.Visible FROM " & Tipo & "PTU E WHERE E.IdEnsayo = " & IdEnsayo & " ORDER BY Nombre ASC"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return result
    End Function
    Public Shared Function loadEshPrincipalTodosUNI(ByVal rutacn As String, ByVal IdEnsayo As Integer, ByVal Tipo As String) As DataTable
        Dim result As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        ' Same shape for the Tipo & "Universitario" tables, but here the IdEnsayo argument is
        ' compared with IdRel.
        cmd.CommandText = "SELECT DISTINCT E.Id" & Tipo & ", E.Nombre, E.Visible FROM " & Tipo & "Universitario E WHERE E.IdRel = " & IdEnsayo & " ORDER BY Nombre ASC"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists the children of one parent row in a PTU table. SubTipo names the child id column, and
    ''' "Area" is mapped to the table Areas. Tipo names the parent column, with "Eje" mapped to
    ''' Ejes. Example: Tipo "Eje", SubTipo "Area", IdTipo 5 gives SELECT DISTINCT E.IdArea,
    ''' E.Nombre, E.Visible FROM AreasPTU E WHERE E.IdEjes= 5, matching the IdEjes column that
    ''' addAreaPTU fills. Any other SubTipo is used unchanged for both the column and the table.
    ''' </summary>
    Public Shared Function loadEshSecundarioTodosPTU(ByVal rutacn As String, ByVal IdEnsayo As Integer, ByVal Tipo As String, ByVal SubTipo As String, ByVal IdTipo As Integer) As DataTable
        Dim result As New DataTable
        Dim Tabla As String
        Tabla = SubTipo
        If SubTipo = "Area" Then
            Tabla = "Areas"
        End If
        If Tipo = "Eje" Then
            Tipo = "Ejes"
        End If
        cn.ConnectionString = rutacn
        cmd.Connection = cn 'sintaxis select
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Id" & SubTipo & ", E.Nombre, E.Visible FROM " & Tabla & "PTU E WHERE E.Id" & Tipo & "= " & IdTipo & " ORDER BY Nombre ASC"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(result)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return result
    End Function

End Class
