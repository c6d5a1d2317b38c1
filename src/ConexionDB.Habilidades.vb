' Reads and writes ejes, habilidades and their links in a MySQL database, all through the shared
' cn, cmd and da fields of ConexionDB. Every method points cn at the connection string it receives
' and reuses the single cmd by replacing its text and parameters. The methods then either fill a
' new DataTable or DataSet through da, or open, execute and close cn once per statement. Errors
' caught in the Try blocks are shown in a critical MsgBox and the method returns early, with no
' transaction, so statements that already ran stay applied. The load methods supply what the write
' methods consume: loadGradsHab returns rows whose column 1 is IdRel, the column that updateEje,
' addHab and updateHab read from grados.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

#Region "Ejes"

    ''' <summary>
    ''' Renames the eje and replaces its grade links with exactly the rows in grados. It deletes
    ''' every EjesEnRel row for the eje, then inserts one row per grados row. Each statement opens
    ''' and closes cn on its own, so a failure midway leaves the new name applied and the links
    ''' partly rebuilt. An empty grados leaves the eje with no links at all.
    ''' </summary>
    Public Shared Sub updateEje(ByVal rutacn As String, ByVal grados As DataTable, ByVal eje As Integer, ByVal nombre As String)
        ' These three settings are set again on every call because cn and cmd are shared by every
        ' method here, and the previous call may have left other values.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Ejes SET Nombre = @nombre WHERE IdEje = @eje"

        ' Clearing is needed before adding because cmd still holds the parameters of whatever
        ' statement ran last.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", eje)
        cmd.Parameters.AddWithValue("@nombre", nombre)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el eje en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try


        ' The delete has to run before the inserts; without it, links the caller removed from
        ' grados would survive next to the new ones.
        cmd.CommandText() = "DELETE FROM EjesEnRel WHERE IdEje = @eje"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", eje)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex1 As Exception
            MsgBox("Se produjo un error al actualizar el eje en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        For Each row As DataRow In grados.Rows()
            cmd.CommandText() = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES (@eje, @rel)"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            ' The value is read by position, so grados must carry IdRel as its second column: a
            ' row ("Grado A", 12) inserts the pair (eje, 12).
            cmd.Parameters.AddWithValue("@rel", row(1))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar el eje en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' This overload is chosen by its Boolean argument and only sets Ejes.Activo; the name and
    ''' links stay untouched.
    ''' </summary>
    Public Shared Sub updateEje(ByVal rutacn As String, ByVal estado As Boolean, ByVal eje As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Ejes SET Activo = @estado WHERE IdEje = @eje"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@eje", eje)
        cmd.Parameters.AddWithValue("@estado", estado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el eje en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Same toggle as the Boolean updateEje, applied to Subejes and keyed by a Long id.
    ''' </summary>
    Public Shared Sub updateSubeje(ByVal rutacn As String, ByVal estado As Boolean, ByVal subeje As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Subejes SET Activo = @estado WHERE IdSubeje = @subeje"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@subeje", subeje)
        cmd.Parameters.AddWithValue("@estado", estado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el eje en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Same toggle applied to Areas, keyed by IdArea.
    ''' </summary>
    Public Shared Sub updateArea(ByVal rutacn As String, ByVal estado As Boolean, ByVal idarea As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Areas SET Activo = @estado WHERE IdArea = @idarea"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idarea", idarea)
        cmd.Parameters.AddWithValue("@estado", estado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el area en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

#End Region

#Region "Habilidades"

    ''' <summary>
    ''' Lists each habilidad once per asignatura it reaches through HabsEnRel and RelAsigGrad.
    ''' DISTINCT collapses several grades of one asignatura: a habilidad linked to two grades of the
    ''' same asignatura yields one row, plus one row for each further asignatura. Rows with
    ''' IdHabilidad of 1 or lower are left out.
    ''' </summary>
    Public Shared Function loadHabs(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "SELECT DISTINCT H.Nombre AS Habilidad, H.IdHabilidad, A.Nombre AS Asignatura, A.IdAsignatura, H.Activo FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER JOIN RelAsigGrad R ON HR.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE H.IdHabilidad > 1 ORDER BY Asignatura ASC, Habilidad ASC"

        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' On failure the empty table returns before the next step, which would otherwise look
            ' up an Activo column that does not exist.
            Return dt
        End Try

        ' Activo is set writable so callers can change the flag in the returned rows. This column
        ' is only reached when the fill succeeded.
        dt.Columns("Activo").ReadOnly() = False

        Return dt
    End Function

    ''' <summary>
    ''' Runs the same join as loadHabs but returns Visible instead of Activo and no IdAsignatura.
    ''' The Visible column is left as the fill produced it, and on failure an empty table is
    ''' returned.
    ''' </summary>
    Public Shared Function loadHabsV(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "SELECT DISTINCT H.Nombre AS Habilidad, H.IdHabilidad, A.Nombre AS Asignatura, H.Visible FROM Habilidades H INNER JOIN HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER JOIN RelAsigGrad R ON HR.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE H.IdHabilidad > 1 ORDER BY Asignatura ASC, Habilidad ASC"

        cmd.Parameters.Clear()

        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' An idhab of 0 lists every active asignatura. Any other id lists only the asignaturas
    ''' reachable from that habilidad's HabsEnRel links, whether active or not.
    ''' </summary>
    Public Shared Function loadAsigsHab(ByVal rutacn As String, ByVal idhab As Integer) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999
        If idhab = 0 Then
            cmd.CommandText() = "SELECT A.Nombre, A.IdAsignatura FROM Asignaturas A WHERE A.Activo = 1 ORDER BY A.Nombre ASC"
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
        Else
            ' DISTINCT is needed because one asignatura appears once per linked grade in the join.
            cmd.CommandText() = "SELECT DISTINCT A.Nombre, A.IdAsignatura FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN HabsEnRel HR ON R.IdRel = HR.IdRel WHERE HR.IdHabilidad = @hab ORDER BY A.Nombre ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", idhab)

            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Creates a habilidad in three steps: insert it and read back its id, link it to each IdRel in
    ''' column 1 of grados, then add a RelHabsOAH row pointing to IdOAH 1. If the first insert
    ''' fails, the method exits before any link is written. A failed link insert stops the remaining
    ''' links and skips the OAH row.
    ''' </summary>
    Public Shared Sub addHab(ByVal rutacn As String, ByVal nombre As String, ByVal grados As DataTable, Optional ByVal mineduc As Integer = 1)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        Dim nhab As Integer = 0
        ' mineduc is an Integer, so the concatenation can only place a number in the SQL text.
        ' LAST_INSERT_ID() is read in the same command and connection, so it is the id of this insert.
        cmd.CommandText() = "INSERT INTO Habilidades(Nombre, Mineduc) VALUES (@nombre, " & mineduc & "); SELECT LAST_INSERT_ID()"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)

        Try
            cn.Open()
            ' ExecuteScalar returns the result of the trailing SELECT, the new id, which CInt
            ' narrows to Integer for the link rows.
            nhab = CInt(cmd.ExecuteScalar())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' The text is set once outside the loop because only the parameter values change from row
        ' to row.
        cmd.CommandText() = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES (@hab, @rel)"

        For Each row As DataRow In grados.Rows()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", nhab)
            cmd.Parameters.AddWithValue("@rel", row(1))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al crear la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

        ' This is the last step, so its failure only shows the message; the habilidad and its
        ' links stay saved.
        cmd.CommandText() = "INSERT INTO RelHabsOAH(IdHabilidad, IdOAH) VALUES (@hab, '1')"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@hab", nhab)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la habilidad y OAH en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Habilidad counterpart of the grados overload of updateEje: it renames, deletes every
    ''' HabsEnRel row for hab, then inserts one link per grados row from column 1. A failure midway
    ''' keeps whatever already ran.
    ''' </summary>
    Public Shared Sub updateHab(ByVal rutacn As String, ByVal grados As DataTable, ByVal hab As Integer, ByVal nombre As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Habilidades SET Nombre = @nombre WHERE IdHabilidad = @hab"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@hab", hab)
        cmd.Parameters.AddWithValue("@nombre", nombre)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try


        ' The delete must precede the inserts so that only the rows now in grados remain linked.
        cmd.CommandText() = "DELETE FROM HabsEnRel WHERE IdHabilidad = @hab"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@hab", hab)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex1 As Exception
            MsgBox("Se produjo un error al actualizar la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        For Each row As DataRow In grados.Rows()
            cmd.CommandText() = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES (@hab, @rel)"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", hab)
            cmd.Parameters.AddWithValue("@rel", row(1))

            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Renames only; HabsEnRel links are left as they are, unlike the updateHab overload that takes
    ''' grados.
    ''' </summary>
    Public Shared Sub updateHabPME(ByVal rutacn As String, ByVal hab As Integer, ByVal nombre As String)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Habilidades SET Nombre = @nombre WHERE IdHabilidad = @hab"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@hab", hab)
        cmd.Parameters.AddWithValue("@nombre", nombre)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' This overload is chosen by its Boolean argument and sets only Habilidades.Activo.
    ''' </summary>
    Public Shared Sub updateHab(ByVal rutacn As String, ByVal estado As Boolean, ByVal hab As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE Habilidades SET Activo = @estado WHERE IdHabilidad = @hab"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@hab", hab)
        cmd.Parameters.AddWithValue("@estado", estado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar la habilidad en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Same Activo toggle applied to IndicadorOAH, keyed by IdIndicador.
    ''' </summary>
    Public Shared Sub updateIndOAH(ByVal rutacn As String, ByVal estado As Boolean, ByVal indoah As Integer)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        cmd.CommandText() = "UPDATE IndicadorOAH SET Activo = @estado WHERE IdIndicador = @indoah"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@indoah", indoah)
        cmd.Parameters.AddWithValue("@estado", estado)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar el Indicador en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Returns two tables of Nombre and IdRel ordered by IdGrado, the column layout that grados in
    ''' addHab and updateHab reads. With hab 0, every grade of asig goes to table 0. Otherwise table
    ''' 0 holds the grades of asig not linked to hab, and table 1 holds those linked.
    ''' </summary>
    Public Shared Function loadGradsHab(ByVal rutacn As String, ByVal hab As Integer, ByVal asig As Integer) As DataSet
        Dim ds As New DataSet

        ' Both tables are added up front so Tables(0) and Tables(1) exist even when the hab 0
        ' branch or an early return leaves one unfilled, in which case it has no columns.
        ds.Tables.Add()
        ds.Tables.Add()

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999
        If hab = 0 Then
            cmd.CommandText() = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)

            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return ds
            End Try
        Else
            ' The subquery matches on IdGrado across every asignatura, so a grade linked to the
            ' habilidad through another asignatura is also kept out of table 0. For example, if
            ' hab is linked through asignatura 2 at grade 5 and the call uses asig 3, grade 5 of
            ' asig 3 lands in table 1.
            cmd.CommandText() = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE G.IdGrado NOT IN (" & _
                                "SELECT R.IdGrado FROM RelAsigGrad R INNER JOIN HabsEnRel HR ON R.IdRel = HR.IdRel WHERE HR.IdHabilidad = @hab" & _
                                ") AND R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", hab)
            cmd.Parameters.AddWithValue("@asig", asig)

            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(0))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                ' Returning here leaves table 1 empty, so callers see no linked grades.
                Return ds
            End Try

            cmd.CommandText() = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE G.IdGrado IN (" & _
                                "SELECT R.IdGrado FROM RelAsigGrad R INNER JOIN HabsEnRel HR ON R.IdRel = HR.IdRel WHERE HR.IdHabilidad = @hab" & _
                                ") AND R.IdAsignatura = @asig ORDER BY G.IdGrado ASC"

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", hab)
            cmd.Parameters.AddWithValue("@asig", asig)

            da.SelectCommand = cmd
            Try
                da.Fill(ds.Tables(1))
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return ds
            End Try
        End If

        Return ds
    End Function

#End Region

    ''' <summary>
    ''' Returns a display name plus an id, with the query chosen by tipo. The second column is IdOAE
    ''' for "Curr" and IdEje otherwise. The meaning of asig changes by branch: it is an IdRel for
    ''' Diag, Libre, Test and PME, an IdEnsayo for any other tipo, and unused for Curr.
    ''' </summary>
    Public Shared Function loadCbEjes(ByVal rutacn As String, ByVal asig As Integer, ByVal tipo As String, Optional ByVal dtu As DataTable = Nothing) As DataTable
        Dim dt As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout() = 999999

        ' Builds one placeholder per dtu row so unit values are bound rather than concatenated:
        ' three rows give "IdUnidad IN ( @u0, @u1, @u2) ". dtu must be supplied when tipo is
        ' "Curr". With an empty dtu the text ends as "IN () ", which MySQL rejects, so the fill
        ' fails into the message box and an empty table is returned.
        Dim where As String = "IdUnidad IN ("
        Dim unidades As New List(Of String)
        If tipo = "Curr" Then
            For Each row As DataRow In dtu.Rows()
                where = where & " @u" & unidades.Count & ","
                unidades.Add(row("Unidad").ToString)
            Next
            where = where.TrimEnd(","c)
            where = where & ") "
        End If

        If tipo = "Curr" Then
            ' Prefixing the built fragment with "ER." turns it into ER.IdUnidad IN (...).
            cmd.CommandText() = "SELECT DISTINCT E.Nombre AS NomAsig, E.IdOAE FROM OAE E INNER JOIN RelUnidadOAE ER ON E.IdOAE = ER.IdOAE " & _
                                "WHERE E.Mineduc='1' and ER." & where & " AND E.Activo = '1' ORDER BY NomAsig ASC"

        ElseIf tipo = "Diag" Or tipo = "Libre" Or tipo = "Test" Then
            cmd.CommandText() = "SELECT E.Nombre AS NomAsig, E.IdEje FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje " & _
                                "WHERE E.Mineduc='0' and ER.IdRel = @asig AND E.Activo = '1' ORDER BY NomAsig ASC"

        ElseIf tipo = "PME" Then
            cmd.CommandText() = "SELECT E.Nombre AS NomAsig, E.IdEje FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje " & _
                                "WHERE ER.IdRel = @asig AND E.Activo = '1' AND E.PME = '1' ORDER BY NomAsig ASC"

        Else
            Dim tabla As String = ""
            ' Only the letters and digits of tipo become a table-name suffix: "Sim-2" gives
            ' DistEnsayosSim2 and EnsayosSim2. A Nothing tipo, or one with none of these
            ' characters, gives plain DistEnsayos and Ensayos.
            If tipo IsNot Nothing Then tabla = New String(tipo.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
            ' Eje 1 gets an empty Asig and no prefix, so it sorts first; other ejes read as
            ' "(Asignatura) Nombre". Asignaturas is joined by a comma and tied to DE in the WHERE
            ' clause through R.IdRel = DE.IdRel.
            cmd.CommandText() = "SELECT DISTINCT CONCAT(CASE E.IdEje WHEN '1' THEN '' ELSE CONCAT('(',A.Nombre,') ') END,E.Nombre) AS NomAsig, E.IdEje, CASE E.IdEje WHEN '1' THEN '' " & _
                                "ELSE A.Nombre END AS Asig FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN DistEnsayos" & tabla & " DE ON ER.IdRel = DE.IdRel " & _
                                "INNER JOIN Ensayos" & tabla & " EN ON DE.IdEnsayo = EN.IdEnsayo, Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura " & _
                                "WHERE E.Mineduc='0' and E.PME='0' and EN.IdEnsayo = @asig AND R.IdRel = DE.IdRel AND E.Activo = '1' ORDER BY Asig ASC, NomAsig ASC"
        End If

        cmd.Parameters.Clear()
        ' @asig is bound in every branch except Curr, whose text has no such placeholder. The @u
        ' parameters exist only when the Curr branch filled unidades, and their order matches the
        ' placeholders.
        If tipo <> "Curr" Then cmd.Parameters.AddWithValue("@asig", asig)
        For i As Integer = 0 To unidades.Count - 1
            cmd.Parameters.AddWithValue("@u" & i, unidades(i))
        Next

        da.SelectCommand = cmd

        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes almacenados en la base de datos. " & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

End Class
