' Reads and writes the per-question data behind each kind of test: ejes, habilidades and related
' labels, the ensayo list, answer keys, new ensayos with their subject-grade links, and new PTU
' ejes. A text tipo picks the SQL branch and is also concatenated onto table names such as
' EjesHabsCurr or RespuestasLibre. Every method reuses the class-level cn and cmd objects, and
' some also use da, overwriting the connection string, command text and parameters on each call,
' so calls must run one at a time. Except in addEjePTU, caught database errors appear in a message
' box and the method returns an empty or partial result instead of throwing.
Imports System.Text.RegularExpressions
Imports System.Management
Imports MySql.Data
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB
    ''' <summary>
    ''' Returns one row per question of test id with its eje-side labels, ordered by Pregunta. The
    ''' columns depend on tipo: OAE and indicator columns for SIMCE and Curr, Clave and detail for
    ''' TP, and eje and area for the rest, so callers must read the columns of the branch they asked
    ''' for.
    ''' </summary>
    Public Shared Function loadEjes(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds; 999999 is over eleven days, so the client does not cut off
        ' long joins.
        cmd.CommandTimeout = 999999

        ' tipo is pasted into a table name, so only letters are accepted; Nothing becomes an empty
        ' string, which passes and reaches the final branch with the bare table EjesHabs.
        If Not Regex.IsMatch(If(tipo, ""), "^[A-Za-z]*$") Then
            Return dt
        End If

        ' Base gets an empty table before any SQL is set.
        If tipo = "Base" Then
            Return dt
        ElseIf tipo = "SIMCE" Or tipo = "Curr" Then
            ' Each question is matched to an OAE row and an IndicadoresEvaluacion row; a question
            ' lacking either match is dropped by the WHERE joins.
            cmd.CommandText = "SELECT EH.Pregunta,OAE.Nombre AS OAE, OAE.IdOAE,OAE.Detalle,I.Nombre ,I.Detalle as DetalleI ,I.IdIndicador FROM EjesHabs" & tipo & " EH, OAE,IndicadoresEvaluacion I WHERE OAE.IdOAE = EH.IdOAE AND EH.IdIndicador=I.IdIndicador AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "Diag" Or tipo = "Libre" Or tipo = "PME" Or tipo = "Test" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Eje, E.IdEje, A.IdArea,A.Nombre FROM EjesHabs" & tipo & " EH, Ejes E, Areas A WHERE E.IdEje = EH.IdEje AND A.IdArea = EH.IdArea AND EH.IdPrueba = @id ORDER BY Pregunta ASC"

        ElseIf tipo = "TP" Then
            ' TP questions link to TP_OA by IDTP_OA and return its Clave and Detalle instead of an
            ' eje and area.
            cmd.CommandText = "SELECT EH.Pregunta, E.Clave AS Clave, E.IDTP_OA, E.Detalle FROM EjesHabs" & tipo & " EH, TP_OA E WHERE E.IDTP_OA = EH.IDTP_OA AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "PTU" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Eje, EH.IdEje, EH.IdArea,A.Nombre FROM EjesHabs" & tipo & " EH, EjesPTU E, AreasPTU A WHERE E.IdEjes = EH.IdEje AND A.IdArea = EH.IdArea AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "Universitario" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Eje, EH.IdEje, EH.IdArea,A.Nombre FROM EjesHabs" & tipo & " EH, EjesUniversitario E, AreasUniversitario A WHERE E.IdEjes = EH.IdEje AND A.IdArea = EH.IdArea AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "PTUMini" Then
            ' A Mini PTU keeps its rows in EjesHabsPTU, like every writer maps it.
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Eje, EH.IdEje, EH.IdArea,A.Nombre FROM EjesHabsPTU EH, EjesPTU E, AreasPTU A WHERE E.IdEjes = EH.IdEje AND A.IdArea = EH.IdArea AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        Else
            ' Any other letters-only tipo, including the empty string, runs the Ejes/Areas query
            ' against EjesHabs plus that suffix; a table that does not exist shows up only as the
            ' error message below.
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Eje, E.IdEje, A.IdArea,A.Nombre FROM EjesHabs" & tipo & " EH, Ejes E, Areas A WHERE E.IdEje = EH.IdEje AND A.IdArea = EH.IdArea AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        End If
        ' cmd is shared, so the previous call's parameters must be removed before binding @id.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            ' Fill opens and closes the connection itself when it finds it closed, so no explicit
            ' Open is needed here.
            da.Fill(dt)
        Catch ex As Exception
            ' The caller gets no exception, only dt holding whatever was loaded before the error.
            MsgBox("Se produjo un error al cargar los ejes de la prueba seleccionada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same shape as loadEjes but for habilidades: per question, the habilidad with its OAH and
    ''' indicator, or for TP the learning outcome and its evaluation criterion. Base and non-letter
    ''' tipos return an empty table.
    ''' </summary>
    Public Shared Function loadHabs(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If Not Regex.IsMatch(If(tipo, ""), "^[A-Za-z]*$") Then
            Return dt
        End If

        If tipo = "Base" Then
            Return dt
        ElseIf tipo = "Curr" Or tipo = "SIMCE" Then
            ' The join to IndicadorOAH through EH.IndicadorOAH leaves out questions whose
            ' indicator has no row there.
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Habilidad, E.IdHabilidad, SE.IdOAH,SE.Nombre as OAH,SE.Detalle as DetalleOAH, I.IdIndicador,I.Nombre, I.Detalle FROM EjesHabs" & tipo & " EH, Habilidades E, OAH SE, IndicadorOAH I WHERE E.IdHabilidad = EH.IdHabilidad AND SE.IdOAH = EH.IdOAH AND EH.IdPrueba = @id AND EH.IndicadorOAH = I.IdIndicador ORDER BY Pregunta ASC"
        ElseIf tipo = "TP" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Clave, E.TP_IDAE, E.Detalle,SE.TP_IDCE ,SE.Clave as Clave2,SE.Detalle as DetalleOAH2 FROM EjesHabs" & tipo & " EH, TP_AprendizajeEsperado E, TP_CriteriosEvaluación SE WHERE E.TP_IDAE = EH.IDTP_AE AND SE.TP_IDCE = EH.IDTP_CE AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "Diag" Or tipo = "Libre" Or tipo = "PME" Or tipo = "Test" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Habilidad, E.IdHabilidad, SE.IdOAH,SE.Nombre as OAH,SE.Detalle as DetalleOAH, I.IdIndicador,I.Nombre, I.Detalle FROM EjesHabs" & tipo & " EH, Habilidades E, OAH SE, IndicadorOAH I WHERE E.IdHabilidad = EH.IdHabilidad AND SE.IdOAH = EH.IdOAH AND EH.IdPrueba = @id AND EH.IndicadorOAH = I.IdIndicador ORDER BY Pregunta ASC"
        ElseIf tipo = "PTU" Then
            ' PTU has no indicator table, so the empty-string columns and the IndicadorOAH alias
            ' produce the same column names as the Habilidades branches. Every non-TP, non-Base
            ' result can therefore be read the same way.
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Habilidad, EH.IdHabilidad, EH.IdOAH,SE.Nombre as OAH,'' as DetalleOAH, EH.IndicadorOAH as IdIndicador,'' as Nombre, '' as Detalle FROM EjesHabs" & tipo & " EH, HabilidadesPTU E, OAHPTU SE WHERE E.IdHabilidades = EH.IdHabilidad AND SE.IdOAH = EH.IdOAH AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        ElseIf tipo = "Universitario" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Habilidad, EH.IdHabilidad, EH.IdOAH,SE.Nombre as OAH,'' as DetalleOAH, EH.IndicadorOAH as IdIndicador,'' as Nombre, '' as Detalle FROM EjesHabs" & tipo & " EH, HabilidadesUniversitario E, OAHUniversitario SE WHERE E.IdHabilidades = EH.IdHabilidad AND SE.IdOAH = EH.IdOAH AND EH.IdPrueba = @id ORDER BY Pregunta ASC"
        Else
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS Habilidad, E.IdHabilidad, SE.IdOAH,SE.Nombre as OAH,SE.Detalle as DetalleOAH, I.IdIndicador,I.Nombre, I.Detalle FROM EjesHabs" & tipo & " EH, Habilidades E, OAH SE, IndicadorOAH I WHERE E.IdHabilidad = EH.IdHabilidad AND SE.IdOAH = EH.IdOAH AND EH.IdPrueba = @id AND EH.IndicadorOAH = I.IdIndicador ORDER BY Pregunta ASC"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        Try
            ' Unlike loadEjes, this opens the shared connection explicitly and loads through a
            ' reader; the Close on both paths leaves cn closed for the next caller.
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes de la prueba seleccionada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Per-question text type for Curr tests. tipo is only compared with a fixed value and never
    ''' concatenated, so it needs no letters check.
    ''' </summary>
    Public Shared Function loadTipoTexto(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If tipo = "Curr" Then
            ' The inner join drops questions whose IdTipoTexto has no TipoTexto row, so the table
            ' can have fewer rows than the test has questions.
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS 'TipoTexto', E.IdTipoTexto from EjesHabsCurr EH inner join TipoTexto E on E.IdTipoTexto = EH.IdTipoTexto WHERE EH.IdPrueba = @id ORDER BY Pregunta ASC"
        Else
            ' Only Curr tests carry this column; the others get an empty table.
            Return dt
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Per-question cognitive skill, built like loadTipoTexto; questions without a matching
    ''' HabilidadCognitiva row are left out by the inner join.
    ''' </summary>
    Public Shared Function loadHabilidadCognitiva(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If tipo = "Curr" Then
            cmd.CommandText = "SELECT EH.Pregunta, E.Nombre AS 'HabilidadCognitiva', E.IDHabilidadCognitiva from EjesHabsCurr EH inner join HabilidadCognitiva E on E.IDHabilidadCognitiva = EH.IDHabilidadCognitiva WHERE EH.IdPrueba = @id ORDER BY Pregunta ASC"
        Else
            ' Only Curr tests carry this column; the others get an empty table.
            Return dt
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Overload keyed by ensayo. DISTINCT is needed because the ensayo joins one DistEnsayosPSU row
    ''' per subject-grade link. An ensayo that addEnsayos linked to grades 9 to 12 has four such
    ''' rows, so each question row would otherwise appear four times.
    ''' </summary>
    Public Shared Function loadEjes(ByVal rutacn As String, ByVal ensayo As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT EH.Pregunta,E.Nombre AS Eje, E.IdEje, AR.IdArea FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN DistEnsayosPSU D ON R.IdRel = D.IdRel INNER JOIN DistEjesPSU EH ON D.IdEnsayo = EH.IdEnsayo, Ejes E , Areas AR WHERE E.IdEje = EH.IdEje AND AR.IdArea = EH.IdArea AND D.IdEnsayo = @ensayo ORDER BY Pregunta ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes del ensayo seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    Public Shared Function loadEjesPSU(ByVal rutacn As String, ByVal ensayo As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' EjesEnRel keeps only ejes registered for one of the ensayo's own links (D.IdRel);
        ' DISTINCT again collapses the repeats that several links produce.
        cmd.CommandText = "SELECT DISTINCT EH.Pregunta,E.Nombre AS Eje, E.IdEje, AR.IdArea FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN DistEnsayosPSU D ON R.IdRel = D.IdRel INNER JOIN DistEjesPSU EH ON D.IdEnsayo = EH.IdEnsayo, Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje, Areas AR WHERE D.IdRel = ER.IdRel AND E.IdEje = EH.IdEje AND AR.IdArea = EH.IdArea AND D.IdEnsayo = @ensayo ORDER BY Pregunta ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        Try
            ' Spins with an empty body until the shared connection reports Closed, so Open is not
            ' called while another call still holds cn.
            While cn.State <> ConnectionState.Closed

            End While
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes del ensayo seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    Public Shared Function loadUnidades(ByVal rutacn As String, ByVal idprueba As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Returns only unit ids, under the column name Unidad, in no set order.
        cmd.CommandText = "SELECT IdUnidad As Unidad FROM UnidadesPruebasCurr WHERE IdPrueba=@idprueba"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idprueba", idprueba)
        Try
            While cn.State <> ConnectionState.Closed

            End While
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar unidades de la prueba. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Writes each form's answer grid back to Respuestas plus tipo. Grid i holds form i+1 and its
    ''' row j holds question j+1; columns 1 to 5 give A to E, and columns 6 to 8 give F to H. dgvs
    ''' needs at least formas grids. Each row is a separate UPDATE, so a failure stops the loop and
    ''' keeps the rows already written.
    ''' </summary>
    Public Shared Sub updatePauta(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal formas As Integer, ByVal dgvs() As DataGridView)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If Not Regex.IsMatch(If(tipo, ""), "^[A-Za-z]*$") Then
            Exit Sub
        End If

        ' Only Libre tests update the F, G and H columns.
        If tipo = "Libre" Then
            cmd.CommandText = "UPDATE Respuestas" & tipo & " SET A = @A, B = @B, C = @C, D = @D, E = @E, F = @F, G = @G, H = @H WHERE IdPrueba = @id AND Forma = @forma AND Pregunta = @Pregunta"
        Else
            cmd.CommandText = "UPDATE Respuestas" & tipo & " SET A = @A, B = @B, C = @C, D = @D, E = @E WHERE IdPrueba = @id AND Forma = @forma AND Pregunta = @Pregunta"
        End If

        ' Example: formas = 2 with grids of 3 and 2 rows sends five updates, for Forma 1 with
        ' Pregunta 1 to 3 and Forma 2 with Pregunta 1 to 2.
        For i As Integer = 0 To formas - 1
            For j As Integer = 0 To dgvs(i).RowCount - 1
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@A", dgvs(i).Item(1, j).Value)
                cmd.Parameters.AddWithValue("@B", dgvs(i).Item(2, j).Value)
                cmd.Parameters.AddWithValue("@C", dgvs(i).Item(3, j).Value)
                cmd.Parameters.AddWithValue("@D", dgvs(i).Item(4, j).Value)
                cmd.Parameters.AddWithValue("@E", dgvs(i).Item(5, j).Value)
                ' A grid without columns 6 to 8 throws on Item; the error is swallowed and the
                ' remaining F to H parameters are skipped, which the non-Libre statement does not
                ' need.
                Try
                    cmd.Parameters.AddWithValue("@F", dgvs(i).Item(6, j).Value)
                    cmd.Parameters.AddWithValue("@G", dgvs(i).Item(7, j).Value)
                    cmd.Parameters.AddWithValue("@H", dgvs(i).Item(8, j).Value)
                Catch ex As Exception

                End Try
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@forma", i + 1)
                cmd.Parameters.AddWithValue("@Pregunta", j + 1)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al guardar los cambios en la pauta. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lists ensayos of tipo by name. SIMCE rows also carry the grade each ensayo is linked to,
    ''' plus C1 and C2, sorted by grade first. A SIMCE ensayo linked to several grades appears once
    ''' per grade.
    ''' </summary>
    Public Shared Function loadEnsayos(ByVal rutacn As String, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        If Not Regex.IsMatch(If(tipo, ""), "^[A-Za-z]*$") Then
            Return dt
        End If

        If tipo = "SIMCE" Then
            cmd.CommandText = "SELECT DISTINCT E.IdEnsayo, E.Nombre AS Nombre, G.Nombre AS Grado, G.IdGrado, E.C1, E.C2 FROM Ensayos" & tipo & " E INNER JOIN DistEnsayos" & tipo & " D ON E.IdEnsayo = D.IdEnsayo INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Grados G ON R.IdGrado = G.IdGrado ORDER BY G.IdGrado ASC, E.Nombre ASC"
        Else
            cmd.CommandText = "SELECT DISTINCT E.IdEnsayo, E.Nombre AS Nombre FROM Ensayos" & tipo & " E ORDER BY E.Nombre ASC"
        End If

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ensayos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Creates an ensayo of tipo and links it to each subject in asig; for PSU and PTU it then
    ''' imports conversion data from rutaconv for the new id. Each statement commits on its own, so
    ''' an error after the first insert leaves the ensayo and any links made so far in the database.
    ''' </summary>
    Public Shared Sub addEnsayos(ByVal rutacn As String, ByVal nombre As String, ByVal c1 As Integer, ByVal c2 As Integer, ByVal asig As ListBox, ByVal tipo As String, ByVal rutaconv As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If Not Regex.IsMatch(If(tipo, ""), "^[A-Za-z]*$") Then
            Exit Sub
        End If
        If tipo = "SIMCE" Then
            cmd.CommandText = "INSERT INTO Ensayos" & tipo & "(Nombre, C1, C2) VALUES (@Nombre, @c1, @c2)"
        Else
            ' Non-SIMCE ensayos start with NumPreg 80; @c1 and @c2 are still bound below but this
            ' statement does not use them.
            cmd.CommandText = "INSERT INTO Ensayos" & tipo & "(Nombre, NumPreg) VALUES (@Nombre, '80')"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@c1", c1)
        cmd.Parameters.AddWithValue("@c2", c2)
        Dim id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment value MySQL assigned to the row this command
            ' just inserted.
            id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el ensayo en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
        ' The new ensayo's id comes from the insert above and is read back by that id.
        cmd.CommandText = "SELECT IdEnsayo FROM Ensayos" & tipo & " WHERE IdEnsayo = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", id)

        Try
            cn.Open()
            ' The IdEnsayo read back here becomes the id for every link and import below.
            id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear el ensayo en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        Dim rowAsig As DataRowView

        ' Each ListBox item must be a DataRowView. Its second column is used as the IdRel for
        ' SIMCE and as the IdAsignatura for other tipos.
        For Each rowAsig In asig.Items
            ' The insert text is set on each pass because the non-SIMCE branch replaces
            ' cmd.CommandText with a lookup.
            cmd.CommandText = "INSERT INTO DistEnsayos" & tipo & "(IdEnsayo, IdRel) VALUES (@ensayo, @rel)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", id)
            If tipo = "SIMCE" Then
                cmd.Parameters.AddWithValue("@rel", rowAsig.Item(1))
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear el ensayo en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

            Else
                'Se crea el ensayo en todos los niveles de la asignatura seleccionada
                For i As Integer = 9 To 12
                    Dim idrel As Integer = 0
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R WHERE R.IdAsignatura = @asig AND R.IdGrado = @grado"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@asig", rowAsig.Item(1))
                    cmd.Parameters.AddWithValue("@grado", i)
                    Try
                        cn.Open()
                        ' When the subject has no link for grade i, ExecuteScalar yields Nothing
                        ' and the Integer becomes 0, so the check below skips that grade. Example:
                        ' a subject linked only to grades 11 and 12 gets two DistEnsayos rows.
                        idrel = cmd.ExecuteScalar
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al crear el ensayo en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        Exit Sub
                    End Try
                    'Si se encontró la relación asignatura-grado, se crea la relación prueba-rel
                    If idrel > 0 Then
                        ' The lookup just above replaced cmd.CommandText, so the insert text must
                        ' be restored before each link.
                        cmd.CommandText = "INSERT INTO DistEnsayos" & tipo & "(IdEnsayo, IdRel) VALUES (@ensayo, @rel)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@ensayo", id)
                        cmd.Parameters.AddWithValue("@rel", idrel)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al crear el ensayo en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                            Exit Sub
                        End Try
                    End If
                Next
            End If

        Next
        ' Only PSU and PTU import a conversion, and only when every insert above succeeded, since
        ' each failure exits first.
        If tipo = "PSU" Then
            CargaBase.importarConv(rutacn, rutaconv, id)
        ElseIf tipo = "PTU" Then
            CargaBase.importarConvPTU(rutacn, rutaconv, id)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a visible PTU eje named nombre, trimmed, for ensayo IdEnsayo and returns its new
    ''' IdEjes. If the insert throws, it returns the value held so far without a message; a failed
    ''' read-back returns 0.
    ''' </summary>
    Public Shared Function addEjePTU(ByVal rutacn As String, ByVal nombre As String, IdEnsayo As String) As Integer
        Dim idPrueba As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "Insert into EjesPTU (Nombre, Visible, IdEnsayo) Values (@Nombre, 1, @IdEnsayo)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", nombre.Trim)
        cmd.Parameters.AddWithValue("@IdEnsayo", IdEnsayo)
        Try
            cn.Open()
            ' The affected-row count stored here is replaced on the next line by the generated id.
            idPrueba = cmd.ExecuteNonQuery()
            idPrueba = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return idPrueba
        End Try
        ' As with ensayos, the new id comes from the insert above and is read back by that id.
        cmd.CommandText = "SELECT IdEjes FROM EjesPTU WHERE IdEjes = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", idPrueba)
        Try
            cn.Open()
            ' If no row matches, ExecuteScalar gives Nothing and the returned id becomes 0.
            idPrueba = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            idPrueba = 0
            cn.Close()
        End Try
        Return idPrueba
    End Function

End Class
