' Reads and updates assessment metadata: skill lists for a subject or essay, per-question axis,
' area and skill assignments taken from a grid, name uniqueness checks, and student lookups by
' Rut. Every method reuses the class's shared cn, cmd and da objects. Each one resets the
' connection string, timeout, command text and parameters before querying, so calls must not run
' at the same time. The grid update methods map row index to question number (row 0 is question 1)
' and, when every row succeeds, finish with updateDetalle. The Rut-based lookups, except
' getIdAlumno, retry with a "1" prefix while the Rut is shorter than 10 characters and nothing was
' found.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Management
Imports Talnevio.Procesos
Imports Talnevio.Estructuras
Imports MySqlBackup

Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns skill names and ids for a subject relation or an essay, chosen by tipo, for filling
    ''' a combo box. On a load error it shows a message and returns whatever rows were filled,
    ''' possibly none.
    ''' </summary>
    Public Shared Function loadCbHabs(ByVal rutacn As String, ByVal asig As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' "Curr" keeps only Mineduc skills, "Diag"/"Libre" keep non-Mineduc PME skills, "PME"
        ' keeps all PME skills, and "Test" keeps every active skill linked to the relation.
        If tipo = "Curr" Then
            cmd.CommandText = "SELECT H.Nombre AS NomAsig, H.IdHabilidad FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad WHERE H.Mineduc='1' and HR.IdRel = @asig AND H.Activo = 1 ORDER BY H.Nombre ASC"
        ElseIf tipo = "Diag" Or tipo = "Libre" Then
            cmd.CommandText = "SELECT H.Nombre AS NomAsig, H.IdHabilidad FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad WHERE H.Mineduc='0' and HR.IdRel = @asig AND H.Activo = 1 AND H.PME = 1 ORDER BY H.Nombre ASC"
        ElseIf tipo = "PME" Then
            cmd.CommandText = "SELECT H.Nombre AS NomAsig, H.IdHabilidad FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad WHERE HR.IdRel = @asig AND H.Activo = 1 AND H.PME = 1 ORDER BY H.Nombre ASC"
        ElseIf tipo = "Test" Then
            cmd.CommandText = "SELECT H.Nombre AS NomAsig, H.IdHabilidad FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad WHERE HR.IdRel = @asig AND H.Activo = 1 ORDER BY H.Nombre ASC"
        Else
            ' Any other tipo is treated as an essay family: it is spliced into the
            ' DistEnsayos/Ensayos table names, and @asig becomes an essay id. Skill id 1 gets no
            ' "(Subject) " prefix and an empty Asig, so it sorts before the subject groups.
            cmd.CommandText = "SELECT DISTINCT CONCAT(CASE H.IdHabilidad WHEN '1' THEN '' ELSE CONCAT('(',A.Nombre,') ') END,H.Nombre) AS NomAsig, H.IdHabilidad, CASE H.IdHabilidad WHEN '1' THEN '' ELSE A.Nombre END AS Asig FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER JOIN DistEnsayos" & tipo & " DE ON HR.IdRel = DE.IdRel INNER JOIN Ensayos" & tipo & " EN ON DE.IdEnsayo = EN.IdEnsayo, Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE H.Mineduc='1' and EN.IdEnsayo = @asig AND R.IdRel = DE.IdRel AND H.Activo = 1 ORDER BY Asig ASC, NomAsig ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@asig", asig)
        ' The adapter opens and closes cn itself during Fill, so there are no explicit Open/Close
        ' calls here.
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las habilidades almacenadas en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Writes grid columns 2 (axis) and 3 (area) to EjesHabs plus tipo, one UPDATE per row, keyed
    ''' by test id and question number. It then refreshes the detail with code 1.
    ''' </summary>
    Public Shared Sub updateEjes(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal dgv As DataGridView, ByVal pr As Prueba)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE EjesHabs" & tipo & " SET IdEje = @eje, IdArea = @area WHERE IdPrueba = @id AND Pregunta = @Pregunta"
        ' Each row opens and closes the connection on its own. A failure stops the loop, so
        ' earlier rows stay saved and updateDetalle is skipped.
        For fila As Integer = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", dgv.Item(2, fila).Value)
            cmd.Parameters.AddWithValue("@area", dgv.Item(3, fila).Value)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@Pregunta", fila + 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la distribución de ejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
        updateDetalle(rutacn, id, tipo, 1, pr)
    End Sub

    ''' <summary>
    ''' Same per-row flow as updateEjes, but only grid column 2 is written, into IDTP_OA.
    ''' </summary>
    Public Shared Sub updateEjesTP(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal dgv As DataGridView, ByVal pr As Prueba)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE EjesHabs" & tipo & " SET IDTP_OA = @IDTP_OA WHERE IdPrueba = @id AND Pregunta = @Pregunta"
        For fila As Integer = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IDTP_OA", dgv.Item(2, fila).Value)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@Pregunta", fila + 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la distribución de ejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
        updateDetalle(rutacn, id, tipo, 1, pr)
    End Sub

    ''' <summary>
    ''' Overload for DistEjesPSU, keyed by essay instead of test. It takes no Prueba and triggers no
    ''' detail refresh.
    ''' </summary>
    Public Shared Sub updateEjes(ByVal rutacn As String, ByVal ensayo As Integer, ByVal dgv As DataGridView)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE DistEjesPSU SET IdEje = @eje, IdArea = @area WHERE IdEnsayo = @ensayo AND Pregunta = @pregunta"
        For fila As Integer = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", dgv.Item(2, fila).Value)
            cmd.Parameters.AddWithValue("@area", dgv.Item(3, fila).Value)
            cmd.Parameters.AddWithValue("@ensayo", ensayo)
            cmd.Parameters.AddWithValue("@pregunta", fila + 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la distribución de ejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' Exit For has the same effect as Exit Sub here, since nothing follows the loop.
                Exit For
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes per-question skill data and then refreshes the detail with code 3. For "TP", grid
    ''' columns 2 and 4 go to IDTP_AE and IDTP_CE. For other types, columns 2, 3 and 6 go to
    ''' IdHabilidad, IdOAH and IndicadorOAH.
    ''' </summary>
    Public Shared Sub updateHabs(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal dgv As DataGridView, ByVal pr As Prueba)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "TP" Then
            cmd.CommandText = "UPDATE EjesHabs" & tipo & " SET IDTP_AE = @hab, IDTP_CE = @oah WHERE IdPrueba = @id AND Pregunta = @Pregunta"
        Else
            cmd.CommandText = "UPDATE EjesHabs" & tipo & " SET IdHabilidad = @hab, IdOAH = @oah, IndicadorOAH=@ind WHERE IdPrueba = @id AND Pregunta = @Pregunta"
        End If

        For fila As Integer = 0 To dgv.RowCount - 1
            cmd.Parameters.Clear()
            If tipo = "TP" Then
                cmd.Parameters.AddWithValue("@hab", dgv.Item(2, fila).Value)
                cmd.Parameters.AddWithValue("@oah", dgv.Item(4, fila).Value)
            Else
                cmd.Parameters.AddWithValue("@hab", dgv.Item(2, fila).Value)
                cmd.Parameters.AddWithValue("@oah", dgv.Item(3, fila).Value)
                cmd.Parameters.AddWithValue("@ind", dgv.Item(6, fila).Value)
            End If

            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@Pregunta", fila + 1)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la distribución de habilidades. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' Leaving here skips updateDetalle, while rows already updated remain changed.
                Exit Sub
            End Try
        Next
        updateDetalle(rutacn, id, tipo, 3, pr)
    End Sub

    ''' <summary>
    ''' Reports whether a name is already used in the table for tipo. "PSUMini" and "PTUMini" map to
    ''' PruebasPSU and PruebasPTU, "Encuesta" maps to Encuestas, and any other value is appended to
    ''' "Pruebas". On error it shows a message and returns False.
    ''' </summary>
    Public Shared Function existeNombre(ByVal rutacn As String, ByVal tipo As String, ByVal nombre As String) As Boolean
        Dim existe As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "PSUMini" Then
            cmd.CommandText = "SELECT COUNT(*) FROM PruebasPSU WHERE Nombre = @nombre"
        ElseIf tipo = "PTUMini" Then
            cmd.CommandText = "SELECT COUNT(*) FROM PruebasPTU WHERE Nombre = @nombre"
        ElseIf tipo = "Encuesta" Then
            cmd.CommandText = "SELECT COUNT(*) FROM Encuestas WHERE Nombre = @nombre"
        Else
            cmd.CommandText = "SELECT COUNT(*) FROM Pruebas" & tipo & " WHERE Nombre = @nombre"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        Try
            cn.Open()
            If CInt(cmd.ExecuteScalar) > 0 Then
                existe = True
            End If
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al comprobar la disponibilidad del nombre ingresado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return existe
    End Function

    ''' <summary>
    ''' Returns the student's name, or "" when nothing matches.
    ''' </summary>
    Public Shared Function getAlumno(ByVal rutacn As String, ByVal rut As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM Alumnos WHERE Rut = @rut"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        Try
            cn.Open()
            ' When no row matches, ExecuteScalar yields Nothing and ToString throws. The silent
            ' catch leaves nombre as "".
            nombre = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        ' The recursion keeps prefixing "1" until a match appears or the length reaches 10. For
        ' example, an 8-character Rut is tried as is, then with "1", then with "11", and then it
        ' stops.
        If nombre = "" And rut.Length < 10 Then
            nombre = getAlumno(rutacn, "1" & rut)
        End If
        Return nombre
    End Function

    ''' <summary>
    ''' Returns the student id, or 0 on error or when nothing matches. A positive master restricts
    ''' the match to students related to that client through RelAlumClien.
    ''' </summary>
    Public Shared Function getIdAlumno(ByVal rutacn As String, ByVal rut As String, Optional ByVal master As Long = 0) As Integer
        Dim id As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Parameters are cleared before the branch because the master branch adds @cliente ahead
        ' of @rut.
        cmd.Parameters.Clear()
        If master > 0 Then
            cmd.CommandText = "SELECT A.IdAlumno FROM Alumnos A INNER JOIN RelAlumClien R ON A.IdAlumno = R.IdAlumno WHERE R.IdCliente = @cliente AND A.Rut = @rut"
            cmd.Parameters.AddWithValue("@cliente", master)
        Else
            cmd.CommandText = "SELECT IdAlumno FROM Alumnos WHERE Rut = @rut"

        End If

        cmd.Parameters.AddWithValue("@rut", rut)
        Try
            cn.Open()
            ' The scalar is converted implicitly to Integer, so an empty result becomes 0. Unlike
            ' the name and Rut lookups, there is no "1"-prefix retry here.
            id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Returns the stored Rut equal to the given one. Through the same prefix retry as getAlumno,
    ''' this lets callers find the stored form of a short Rut, e.g. "1" plus the input.
    ''' </summary>
    Public Shared Function getRut(ByVal rutacn As String, ByVal rut As String) As String
        Dim RutAyuda As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Rut FROM Alumnos WHERE Rut = @rut"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        Try
            cn.Open()
            RutAyuda = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        If RutAyuda = "" And rut.Length < 10 Then
            RutAyuda = getRut(rutacn, "1" & rut)
        End If
        Return RutAyuda
    End Function

    ''' <summary>
    ''' Checks whether the student is enrolled in a course whose grade fits the test. "Test" accepts
    ''' any enrolled grade that has any subject relation. The other standard types require the
    ''' test's subject relation (prueba.Asig). "TP" requires a TP_Modulo for the course grade with
    ''' id prueba.Asig. Any other type requires the grade of a subject distributed in essay
    ''' prueba.Asig of DistEnsayos plus the type.
    ''' </summary>
    Public Shared Function verificaGrado(ByVal rutacn As String, ByVal rut As String, ByVal prueba As Prueba) As Boolean
        Dim existe As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "Base" Or prueba.Tipo = "Libre" Or prueba.Tipo = "PME" Or prueba.Tipo = "Test" Then
            If prueba.Tipo = "Test" Then
                cmd.CommandText = "SELECT COUNT(*) FROM RelAsigGrad RA INNER JOIN Grados G ON RA.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE A.Rut = @rut"
            Else
                cmd.CommandText = "SELECT COUNT(*) FROM RelAsigGrad RA INNER JOIN Grados G ON RA.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE A.Rut = @rut AND RA.IdRel = @asig"
            End If
        ElseIf prueba.Tipo = "TP" Then
            cmd.CommandText = "SELECT COUNT(*) FROM RelAsigGrad RA INNER JOIN Cursos C ON RA.IdGrado = C.IdGrado INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN TP_Modulo M ON M.IdGrado = C.IdGrado and M.IDTP_Mod= @asig  WHERE A.Rut = @rut"
        Else
            cmd.CommandText = "SELECT COUNT(*) FROM DistEnsayos" & prueba.Tipo & " D INNER JOIN RelAsigGrad RA ON D.IdRel = RA.IdRel INNER JOIN Grados G ON RA.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno WHERE A.Rut = @rut AND D.IdEnsayo = @asig"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        ' Only the "Test" query lacks an @asig placeholder, so the parameter is added for every
        ' other type.
        If prueba.Tipo = "Test" Then
        Else
            cmd.Parameters.AddWithValue("@asig", prueba.Asig)
        End If
        Try
            cn.Open()
            ' Errors are swallowed and count as no match, which then also triggers the prefix
            ' retry below.
            If CInt(cmd.ExecuteScalar) > 0 Then
                existe = True
            End If
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        ' Same "1"-prefix retry as getAlumno, so a short Rut can match the stored form with the
        ' leading 1.
        If existe = False And rut.Length < 10 Then
            existe = verificaGrado(rutacn, "1" & rut, prueba)
        End If
        Return existe
    End Function


End Class
