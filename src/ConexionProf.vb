' Moves records between two MySQL databases given as connection strings, base and baseprof. Export
' methods do one of two things: copy reference tables from base into baseprof row by row, keeping
' their ids, or serialize base tables into the colec string and copy the matching RTF files into
' destino\Data. Import methods read the baseprof rows that have EnColegio = 0 and insert them into
' base with EnColegio set. They then copy the RTF files under the new ids and record each teacher
' id and new id pair for the serie. All methods share one connection, command, adapter and scratch
' table, so calls must run one after another. Test imports depend on serie and relpreg as left by
' earlier imports.
Imports MySql.Data.MySqlClient

Public Class ConexionProf
    ''' <summary>
    ''' One connection shared by every method. Each method points ConnectionString at base or
    ''' baseprof before use and opens and closes it around each statement, so a method that switches
    ''' databases midway leaves it pointed at the last one it used.
    ''' </summary>
    Public Shared cn As New MySqlConnection
    ''' <summary>
    ''' Shared command whose CommandText and Parameters each method overwrites. Parameter lists are
    ''' cleared before a new set is added, because the same object carries over from the previous
    ''' statement or call.
    ''' </summary>
    Public Shared cmd As New MySqlCommand
    ''' <summary>
    ''' Shared adapter whose SelectCommand is set to cmd before each Fill. Fill opens and closes a
    ''' closed connection by itself, which is why reads never call cn.Open.
    ''' </summary>
    Public Shared da As New MySqlDataAdapter
    ''' <summary>
    ''' Scratch table for the rows of the latest query, which methods either replace or clear of
    ''' rows and columns. exportaDistPr, exportaFormas, importaFormas and importaDistPr replace it
    ''' while their callers are still looping over the previous table. The loop keeps working
    ''' because For Each took that table's Rows collection before the call.
    ''' </summary>
    Public Shared data As New DataTable
    ''' <summary>
    ''' Mapping rows read from PreguntasProfesor in base by importaPregBase and importaPregEnGrupo.
    ''' importaDistPr translates question ids through it, and exportaPregEnGrupo walks it.
    ''' </summary>
    Public Shared relpreg As New DataTable
    ''' <summary>
    ''' GruposProfesor rows from base, loaded by importaGrupos and importaPregEnGrupo and filtered
    ''' by Serie and IdGrupProf to find a group already imported.
    ''' </summary>
    Public Shared relgrup As New DataTable
    ''' <summary>
    ''' Rows of the Pruebas&lt;tipo&gt;Profesor table loaded by importaCurrBase, importaPSUBase or
    ''' importaSIMCEBase. A test whose Serie and IdPruebaProf match a row is skipped.
    ''' </summary>
    Public Shared relprue As New DataTable
    ''' <summary>
    ''' Serie of the teacher database, read by importaPregBase and importaGrupos. The lookups in
    ''' relpreg, relgrup and relprue match it together with the teacher's local id.
    ''' </summary>
    Public Shared serie As String = ""
    ''' <summary>
    ''' Counter for the id-preserving copies: it holds the highest id the copy has consumed in the
    ''' target table. Each such method sets it to 0 before its loop, so no count carries over from
    ''' one table to the next.
    ''' </summary>
    Public Shared k As Integer
    ''' <summary>
    ''' Id of the row last inserted into base, taken from the insert. importaPregEnGrupo also uses it
    ''' as a scratch value.
    ''' </summary>
    Public Shared id As Long

    ''' <summary>
    ''' Appends every row of table tabla in base to colec as one section: the name, '=', the column
    ''' names joined by '&amp;', then '$'. After that come the rows, each as values joined by
    ''' '&amp;' and ended by '%', and finally '#'. Example: Grados with rows (1, A) and (2, B) adds
    ''' Grados=IdGrado&amp;Nombre$1&amp;A%2&amp;B%#. Values are written with ToString and no
    ''' escaping, and a null becomes an empty field.
    ''' </summary>
    Public Shared Sub exportaTabla(ByVal base As String, ByRef colec As String, ByVal tabla As String)
        ' A new table, not a cleared one, so Fill builds its schema from this query alone.
        data = New DataTable

        cn.ConnectionString = base
        cmd.Connection = cn
        ' The table name is joined into the SQL text as given, so it must name an existing table
        ' in base.
        cmd.CommandText = "SELECT * FROM " & tabla
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar la tabla '" & tabla & "'. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' On a failed read colec is left untouched and no section for this table is written.
            Exit Sub
        End Try
        colec &= tabla & "="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        ' Drops the '&' left after the last column name before the header is closed with '$'.
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        For Each row As DataRow In data.Rows
            For i = 0 To data.Columns.Count - 1
                ' Fields are taken by position, so each row lines up with the header's column
                ' order.
                colec &= row(i).ToString & "&"
            Next
            ' Drops the row's trailing '&' before the row is closed with '%'.
            colec = colec.Remove(colec.Length - 1, 1)
            colec &= "%"
        Next
        colec.Remove(colec.Length - 1, 1)
        ' '#' closes the section, so several sections can be chained in one colec string that the
        ' caller keeps passing back in.
        colec &= "#"
    End Sub

    ''' <summary>
    ''' Copies every AnnoPSU row from base into baseprof with IdEnsayo and the other four columns
    ''' unchanged, one INSERT per row.
    ''' </summary>
    Public Shared Sub exportaAño(ByVal base As String, ByVal baseprof As String)
        ' Rows and columns are both cleared so Fill rebuilds the schema from this query instead of
        ' adding to the columns of whatever table data held before.
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdEnsayo, Anno, PC, PS, P FROM AnnoPSU"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las tablas de conversión de puntaje PSU. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' The rows are now in memory, so the shared connection can be re-pointed at baseprof for
        ' the inserts.
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO AnnoPSU(IdEnsayo, Anno, PC, PS, P) VALUES (@id, @año, @pc, @ps, @p)"
        ' Each row opens and closes the connection for its own INSERT with no transaction. If row
        ' j fails, rows 0 to j-1 stay in baseprof and the rest are not copied.
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", data(j)(0))
            cmd.Parameters.AddWithValue("@año", data(j)(1))
            cmd.Parameters.AddWithValue("@pc", data(j)(2))
            cmd.Parameters.AddWithValue("@ps", data(j)(3))
            cmd.Parameters.AddWithValue("@p", data(j)(4))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las tablas de conversión de puntaje PSU. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Copies the IdEnsayo and IdRel pairs of DistEnsayos&lt;tipo&gt; from base into baseprof
    ''' unchanged. tipo is joined into both table names, so tipo PSU reads DistEnsayosPSU in base
    ''' and writes DistEnsayosPSU in baseprof.
    ''' </summary>
    Public Shared Sub exportaDist(ByVal base As String, ByVal baseprof As String, ByVal tipo As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdEnsayo, IdRel FROM DistEnsayos" & tipo
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las distribuciones de asignaturas en los ensayos " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO DistEnsayos" & tipo & "(IdEnsayo, IdRel) VALUES (@ens, @rel)"
        ' Same per-row INSERT and stop-on-first-failure pattern as exportaAño, with the parameter
        ' list rebuilt for every pair.
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ens", data(j)(0))
            cmd.Parameters.AddWithValue("@rel", data(j)(1))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las distribuciones de asignaturas en los ensayos " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Appends the DistribucionPrueba&lt;tipo&gt; rows of one test, chosen by IdPruebaBase =
    ''' prueba, to colec in the section format of exportaTabla. exportaPruebasBase calls it once per
    ''' exported test, so its buffer collects one section per test, each with its own header.
    ''' </summary>
    Public Shared Sub exportaDistPr(ByVal base As String, ByRef colec As String, ByVal tipo As String, ByVal prueba As Long)
        data = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM DistribucionPrueba" & tipo & " WHERE IdPruebaBase = @pr"
        ' Cleared because cmd may still carry parameters from the previous statement, and @pr must
        ' be the only one.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@pr", prueba)
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las distribuciones de preguntas en pruebas " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' The section name is built from tipo, for example DistribucionPruebaSIMCE for tipo SIMCE.
        colec &= "DistribucionPrueba" & tipo & "="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        ' Rows are written in the order Fill returned them; the query has no ORDER BY, so that is
        ' the order base returns.
        For Each row As DataRow In data.Rows
            For i = 0 To data.Columns.Count - 1
                colec &= row(i).ToString & "&"
            Next
            colec = colec.Remove(colec.Length - 1, 1)
            colec &= "%"
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"

    End Sub

    ''' <summary>
    ''' Copies Ejes from base into baseprof so that each row gets the same IdEje it had in base,
    ''' although the INSERT leaves IdEje to the target table. Rows are read in IdEje order, and
    ''' every gap in the ids is consumed by inserting a throwaway row and deleting it. This only
    ''' lines up when the target table starts empty and hands out ids 1, 2, 3 in turn.
    ''' </summary>
    Public Shared Sub exportaEjes(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        ' ORDER BY IdEje is needed because the gap loop compares each id with k and only moves
        ' forward.
        cmd.CommandText = "SELECT IdEje, Nombre, Activo FROM Ejes ORDER BY IdEje"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los ejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO Ejes(Nombre, Activo) VALUES (@nombre, @act)"
        k = 0
        ' j walks the rows in memory while k tracks ids in the target, so the two drift apart as
        ' soon as a gap is filled.
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@act", data(j)(2))
            Try
                ' Example: base ids 1, 2, 5. Ids 1 and 2 insert directly and leave k = 2. For id 5
                ' the loop runs twice: one insert takes id 3 and is deleted, the next takes id 4
                ' and is deleted, leaving k = 4. The insert after the loop then gets id 5.
                While CInt(data(j)(0)) > k + 1
                    ' The connection stays open for the INSERT and DELETE pair, which run on it
                    ' one after the other.
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' The filler row is removed by the id it is expected to have received, k + 1,
                    ' rather than by a value read back from the insert.
                    cmd.CommandText = "DELETE FROM Ejes WHERE IdEje = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    ' CommandText goes back to the INSERT so the next pass, or the final insert
                    ' after the loop, runs the right statement.
                    cmd.CommandText = "INSERT INTO Ejes(Nombre, Activo) VALUES (@nombre, @act)"
                    cn.Close()
                    k += 1
                End While
                ' An id equal to k + 1 skips the loop and comes straight here; so does a repeated
                ' or lower id, which then gets the next id the target hands out.
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                ' k now equals the id this row received, which is its IdEje in base when the
                ' target started empty.
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los ejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' A failure inside the loop can leave cmd holding the DELETE text; resetting it
                ' leaves the shared command holding this table's INSERT.
                cmd.CommandText = "INSERT INTO Ejes(Nombre, Activo) VALUES (@nombre, @act)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies the IdEje and IdRel pairs of EjesEnRel into baseprof verbatim, with no id
    ''' translation, so they refer to the ids that the id-preserving copies give rows in baseprof.
    ''' </summary>
    Public Shared Sub exportaEjesEnRel(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdEje, IdRel FROM EjesEnRel"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las relaciones entre ejes y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES (@eje, @rel)"
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", data(j)(0))
            cmd.Parameters.AddWithValue("@rel", data(j)(1))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las relaciones entre ejes y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Copies EnsayosPSU into baseprof keeping each IdEnsayo, with the same gap-filling scheme as
    ''' exportaEjes.
    ''' </summary>
    Public Shared Sub exportaEnsPSU(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        ' Reading in IdEnsayo order matters for the same reason as in exportaEjes.
        cmd.CommandText = "SELECT IdEnsayo, Nombre, NumPreg FROM EnsayosPSU ORDER BY IdEnsayo"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los ensayos PSU. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO EnsayosPSU(Nombre, NumPreg) VALUES (@nombre, @npreg)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@npreg", data(j)(2))
            Try
                ' For a gap the INSERT runs again with the current row's Nombre and NumPreg, and
                ' that filler row is deleted at once; only the last insert for the row is kept.
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM EnsayosPSU WHERE IdEnsayo = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO EnsayosPSU(Nombre, NumPreg) VALUES (@nombre, @npreg)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los ensayos PSU. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                ' Restores the INSERT text that the loop may have left as the DELETE.
                cmd.CommandText = "INSERT INTO EnsayosPSU(Nombre, NumPreg) VALUES (@nombre, @npreg)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies EnsayosSIMCE, with its C1 and C2 columns, into baseprof keeping each IdEnsayo by the
    ''' gap-filling scheme of exportaEjes.
    ''' </summary>
    Public Shared Sub exportaEnsSIMCE(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdEnsayo, Nombre, C1, C2 FROM EnsayosSIMCE ORDER BY IdEnsayo"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los ensayos SIMCE. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO EnsayosSIMCE(Nombre, C1, C2) VALUES (@nombre, @c1, @c2)"
        ' k restarts at 0 for this table; the counter from a previous copy is not reused.
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@c1", data(j)(2))
            cmd.Parameters.AddWithValue("@c2", data(j)(3))
            Try
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM EnsayosSIMCE WHERE IdEnsayo = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO EnsayosSIMCE(Nombre, C1, C2) VALUES (@nombre, @c1, @c2)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los ensayos SIMCE. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO EnsayosSIMCE(Nombre, C1, C2) VALUES (@nombre, @c1, @c2)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Appends the FormasPrueba&lt;tipo&gt; rows of one test to colec in exportaTabla's section
    ''' format. Like exportaDistPr, it is called once per exported test by exportaPruebasBase.
    ''' </summary>
    Public Shared Sub exportaFormas(ByVal base As String, ByRef colec As String, ByVal tipo As String, ByVal prueba As Long)
        data = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        ' The test id is passed as a parameter, while tipo is joined into the table name, so tipo
        ' must form an existing table name.
        cmd.CommandText = "SELECT * FROM FormasPrueba" & tipo & " WHERE IdPruebaBase = @pr"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@pr", prueba)
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar la distribución por forma de las pruebas " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        colec &= "FormasPrueba" & tipo & "="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        For Each row As DataRow In data.Rows
            For i = 0 To data.Columns.Count - 1
                colec &= row(i).ToString & "&"
            Next
            colec = colec.Remove(colec.Length - 1, 1)
            colec &= "%"
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"
    End Sub

    ''' <summary>
    ''' Copies Grados into baseprof keeping each IdGrado by the gap-filling scheme; Nombre is the
    ''' only copied value.
    ''' </summary>
    Public Shared Sub exportaGrados(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdGrado, Nombre FROM Grados ORDER BY IdGrado"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los grados. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO Grados(Nombre) VALUES (@nombre)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            Try
                ' CInt throws on a null or non-numeric id; the Catch then stops the copy with a
                ' message.
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM Grados WHERE IdGrado = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO Grados(Nombre) VALUES (@nombre)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los grados. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO Grados(Nombre) VALUES (@nombre)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Serializes the question groups of base that are not yet registered for this serie and copies
    ''' their statement files. datagrup receives the IdColegio and IdProfesor rows of GruposProfesor
    ''' for serie, and a group whose IdGrupo appears there as IdColegio is skipped. The other groups
    ''' go into colec as one section named after datagrup.TableName. Each one's RTF file is copied
    ''' into destino\Data, overwriting a file of the same name.
    ''' </summary>
    Public Shared Sub exportaGrupos(ByVal base As String, ByRef datagrup As DataTable, ByVal rtf As String, ByVal destino As String, ByRef colec As String, ByVal serie As String)
        data = New DataTable

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM Grupos"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' This query reuses the connection string of base; only the text and parameters change.
        cmd.CommandText = "SELECT IdColegio, IdProfesor FROM GruposProfesor WHERE Serie = @serie"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@serie", serie)
        da.SelectCommand = cmd
        Try
            ' Fill adds rows to whatever datagrup already holds, so the caller decides whether it
            ' starts empty.
            da.Fill(datagrup)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' The section name comes from the caller's table, while the header columns come from
        ' Grupos.
        colec &= datagrup.TableName & "="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        For Each row As DataRow In data.Rows
            ' The filter is rebuilt for each group with its IdGrupo joined into the expression,
            ' and ToTable copies the matching rows just so they can be counted.
            datagrup.DefaultView.RowFilter = "IdColegio = " & row("IdGrupo").ToString
            If datagrup.DefaultView.ToTable.Rows.Count = 0 Then
                If datagrup.DefaultView.ToTable.Rows.Count > 1 Then MsgBox("OJO!! Doble registro en el certificado")
                For i = 0 To data.Columns.Count - 1
                    colec &= row(i).ToString & "&"
                Next
                colec = colec.Remove(colec.Length - 1, 1)
                colec &= "%"
                ' rtf is used as a prefix, so it normally ends with a path separator. Example:
                ' group 12 copies rtf & 12_EnunciadoGrupoPreguntas.rtf to
                ' destino\Data\12_EnunciadoGrupoPreguntas.rtf.
                System.IO.File.Copy(rtf & row("IdGrupo").ToString & "_EnunciadoGrupoPreguntas.rtf", destino & "\Data\" & row("IdGrupo").ToString & "_EnunciadoGrupoPreguntas.rtf", True)
            End If
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"

    End Sub

    ''' <summary>
    ''' Copies Habilidades into baseprof keeping each IdHabilidad by the gap-filling scheme of
    ''' exportaEjes, with Nombre and Activo as the copied values.
    ''' </summary>
    Public Shared Sub exportaHabs(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdHabilidad, Nombre, Activo FROM Habilidades ORDER BY IdHabilidad"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las habilidades. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO Habilidades(Nombre, Activo) VALUES (@nombre, @act)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@act", data(j)(2))
            Try
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM Habilidades WHERE IdHabilidad = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO Habilidades(Nombre, Activo) VALUES (@nombre, @act)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las habilidades. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO Habilidades(Nombre, Activo) VALUES (@nombre, @act)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies the IdHabilidad and IdRel pairs of HabsEnRel into baseprof unchanged, one INSERT per
    ''' pair, stopping at the first failure.
    ''' </summary>
    Public Shared Sub exportaHabsEnRel(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdHabilidad, IdRel FROM HabsEnRel"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar la relación entre habilidades y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES (@hab, @rel)"
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", data(j)(0))
            cmd.Parameters.AddWithValue("@rel", data(j)(1))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar la relación entre habilidades y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Appends a PreguntaEnGrupo section to colec, but only for questions listed in relpreg, which
    ''' this method reads without filling. For each relpreg row it selects the PreguntaEnGrupo rows
    ''' whose IdPregunta equals that row's IdColegio. Exactly one match writes IdGrupo and
    ''' IdPregunta as a row; zero or several matches write nothing.
    ''' </summary>
    Public Shared Sub exportaPregEnGrupo(ByVal base As String, ByRef colec As String)
        data = New DataTable

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdGrupo, IdPregunta FROM PreguntaEnGrupo"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        colec &= "PreguntaEnGrupo="
        ' The header comes from the query, so it is IdGrupo&IdPregunta, matching the two fields
        ' written per row.
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        For Each row As DataRow In relpreg.Rows
            ' DataTable.Select scans the in-memory table, with the relpreg value joined into the
            ' expression as text.
            Dim res() As DataRow = data.Select("IdPregunta = " & row("IdColegio").ToString)
            If res.Length = 1 Then
                colec &= res(0)("IdGrupo").ToString & "&"
                colec &= res(0)("IdPregunta").ToString & "&"
                ' Removes the '&' after IdPregunta; for group 3 and question 40 the row reads
                ' 3&40%.
                colec = colec.Remove(colec.Length - 1, 1)
                colec &= "%"
            End If
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"

    End Sub

    ''' <summary>
    ''' Serializes the questions of base not yet registered for serie and copies six RTF files for
    ''' each. dataprof receives the IdColegio and IdProfesor rows of PreguntasProfesor for serie,
    ''' and a question whose IdPregunta appears there as IdColegio is skipped. The section takes its
    ''' name from dataprof.TableName and its columns from PreguntasBase.
    ''' </summary>
    Public Shared Sub exportaPregBase(ByVal base As String, ByRef dataprof As DataTable, ByVal rtf As String, ByVal destino As String, ByRef colec As String, ByVal serie As String)
        data = New DataTable

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM PreguntasBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cmd.CommandText = "SELECT IdColegio, IdProfesor FROM PreguntasProfesor WHERE Serie = @serie"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@serie", serie)
        da.SelectCommand = cmd
        Try
            da.Fill(dataprof)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        colec &= dataprof.TableName & "="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"
        For Each row As DataRow In data.Rows
            ' Each question builds its own filter on the IdColegio column of dataprof; ToTable
            ' copies the matching rows only to count them.
            dataprof.DefaultView.RowFilter = "IdColegio = " & row("IdPregunta").ToString
            If dataprof.DefaultView.ToTable.Rows.Count = 0 Then
                If dataprof.DefaultView.ToTable.Rows.Count > 1 Then MsgBox("OJO!! Doble registro en el certificado")
                For i = 0 To data.Columns.Count - 1
                    colec &= row(i).ToString & "&"
                Next
                colec = colec.Remove(colec.Length - 1, 1)
                colec &= "%"
                ' Six files follow each exported question: the statement plus one per alternative
                ' A to E, all copied into destino\Data under the same base id with overwrite on.
                ' The copies are outside any Try, so a missing source file raises out of this
                ' method.
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_Pregunta.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_Pregunta.rtf", True)
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_ALtA.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_ALtA.rtf", True)
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_ALtB.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_ALtB.rtf", True)
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_ALtC.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_ALtC.rtf", True)
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_ALtD.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_ALtD.rtf", True)
                System.IO.File.Copy(rtf & row("IdPregunta").ToString & "_ALtE.rtf", destino & "\Data\" & row("IdPregunta").ToString & "_ALtE.rtf", True)
            End If
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"

    End Sub

    ''' <summary>
    ''' Copies Profesores into baseprof keeping each IdProfesor by the gap-filling scheme, with
    ''' Nombre, Rut, Pass and Admin copied as stored in base.
    ''' </summary>
    Public Shared Sub exportaProf(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdProfesor, Nombre, Rut, Pass, Admin FROM Profesores ORDER BY IdProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los profesores. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO Profesores(Nombre, Rut, Pass, Admin) VALUES (@nombre, @rut, @pass, @admin)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@rut", data(j)(2))
            cmd.Parameters.AddWithValue("@pass", data(j)(3))
            cmd.Parameters.AddWithValue("@admin", data(j)(4))
            Try
                ' Ids match one to one only while the base ids are unique, ascending and at least
                ' 1. If the lowest id is 3, the first pass inserts and deletes fillers for ids 1
                ' and 2 before inserting the row.
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM Profesores WHERE IdProfesor = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO Profesores(Nombre, Rut, Pass, Admin) VALUES (@nombre, @rut, @pass, @admin)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los profesores. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO Profesores(Nombre, Rut, Pass, Admin) VALUES (@nombre, @rut, @pass, @admin)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Serializes the tests of type tipo from Pruebas&lt;tipo&gt;Base that are not registered for
    ''' serie, followed by the distribution and form rows of each exported test. dataprof must
    ''' already hold a table named Pruebas&lt;tipo&gt;Colegio. That table receives the IdColegio and
    ''' IdProfesor rows for serie, and a test whose IdPruebaBase appears there as IdColegio is
    ''' skipped.
    ''' </summary>
    Public Shared Sub exportaPruebasBase(ByVal base As String, ByRef dataprof As DataSet, ByVal rtf As String, ByVal destino As String, ByRef colec As String, ByVal tipo As String, ByVal serie As String)
        data = New DataTable
        ' Makes sure the shared connection is closed before its ConnectionString is replaced.
        cn.Close()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM Pruebas" & tipo & "Base"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cmd.CommandText = "SELECT IdColegio, IdProfesor FROM Pruebas" & tipo & "Colegio WHERE Serie = @serie"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@serie", serie)
        da.SelectCommand = cmd
        Try
            da.Fill(dataprof.Tables("Pruebas" & tipo & "Colegio"))
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' The section name is fixed from tipo here, unlike exportaGrupos and exportaPregBase,
        ' which take it from the caller's table.
        colec &= "Pruebas" & tipo & "Base="
        For Each col As DataColumn In data.Columns
            colec &= col.ColumnName & "&"
        Next
        colec = colec.Remove(colec.Length - 1, 1)
        colec &= "$"

        ' Separate buffers keep the per-test sections out of colec until the tests section is
        ' closed with '#'.
        Dim dispr As String = ""
        Dim disfo As String = ""

        For Each row As DataRow In data.Rows
            dataprof.Tables("Pruebas" & tipo & "Colegio").DefaultView.RowFilter = "IdColegio = " & row("IdPruebaBase").ToString
            If dataprof.Tables("Pruebas" & tipo & "Colegio").DefaultView.ToTable.Rows.Count = 0 Then
                If dataprof.Tables("Pruebas" & tipo & "Colegio").DefaultView.ToTable.Rows.Count > 1 Then MsgBox("OJO!! Doble registro en el certificado")
                ' row.Table is used rather than data because the calls at the end of this loop
                ' replace data with other tables.
                For i = 0 To row.Table.Columns.Count - 1
                    colec &= row(i).ToString & "&"
                Next
                colec = colec.Remove(colec.Length - 1, 1)
                colec &= "%"
                System.IO.File.Copy(rtf & row("IdPruebaBase").ToString & "_EnunciadoPrueba.rtf", destino & "\Data\" & row("IdPruebaBase").ToString & "_EnunciadoPrueba.rtf", True)
                ' These calls overwrite data and cmd's text and parameters. The loop needs none of
                ' them again, since For Each already holds the Rows of the tests table.
                exportaDistPr(base, dispr, tipo, CLng(row("IdPruebaBase")))
                exportaFormas(base, disfo, tipo, CLng(row("IdPruebaBase")))
            End If
        Next
        colec.Remove(colec.Length - 1, 1)
        colec &= "#"

        ' Example: exporting tests 4 and 9 leaves colec as the tests section, then the
        ' DistribucionPrueba sections for 4 and 9, then the FormasPrueba sections for 4 and 9.
        colec &= dispr
        colec &= disfo
    End Sub

    ''' <summary>
    ''' Copies PruebasPSUBase into baseprof keeping each IdPruebaBase by the gap-filling scheme of
    ''' exportaEjes.
    ''' </summary>
    Public Shared Sub exportaPSUBase(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        ' The column order of this SELECT fixes the positions read below: 0 is the id, and 1
        ' Nombre through 11 Priv are the inserted values.
        cmd.CommandText = "SELECT IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv FROM PruebasPSUBase ORDER BY IdPruebaBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO PruebasPSUBase(Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @for, @nmin, @p4, @p7, @año, @pregme, @priv, @encol)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@ens", data(j)(2))
            cmd.Parameters.AddWithValue("@prof", data(j)(3))
            cmd.Parameters.AddWithValue("@fecha", data(j)(4))
            cmd.Parameters.AddWithValue("@for", data(j)(5))
            cmd.Parameters.AddWithValue("@nmin", data(j)(6))
            cmd.Parameters.AddWithValue("@p4", data(j)(7))
            cmd.Parameters.AddWithValue("@p7", data(j)(8))
            cmd.Parameters.AddWithValue("@año", data(j)(9))
            cmd.Parameters.AddWithValue("@pregme", data(j)(10))
            cmd.Parameters.AddWithValue("@priv", data(j)(11))
            ' EnColegio is set True on every copied test whatever it was in base, so
            ' importaPSUBase, which reads only EnColegio = 0 rows from baseprof, leaves these
            ' copies out.
            cmd.Parameters.AddWithValue("@encol", True)
            Try
                ' Filler rows carry this row's full values, including EnColegio, and are deleted
                ' right away.
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM PruebasPSUBase WHERE IdPruebaBase = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO PruebasPSUBase(Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @for, @nmin, @p4, @p7, @año, @pregme, @priv, @encol)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO PruebasPSUBase(Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @for, @nmin, @p4, @p7, @año, @pregme, @priv, @encol)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies PruebasSIMCEBase into baseprof keeping each IdPruebaBase by the gap-filling scheme.
    ''' The column order in the SELECT fixes the indexes used below, for example 5 is PregC and 11
    ''' is Priv.
    ''' </summary>
    Public Shared Sub exportaSIMCEBase(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv FROM PruebasSIMCEBase ORDER BY IdPruebaBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO PruebasSIMCEBase(Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @pregc, @prega, @for, @nmin, @p4, @p7, @priv, @encol)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@ens", data(j)(2))
            cmd.Parameters.AddWithValue("@prof", data(j)(3))
            cmd.Parameters.AddWithValue("@fecha", data(j)(4))
            cmd.Parameters.AddWithValue("@pregc", data(j)(5))
            cmd.Parameters.AddWithValue("@prega", data(j)(6))
            cmd.Parameters.AddWithValue("@for", data(j)(7))
            cmd.Parameters.AddWithValue("@nmin", data(j)(8))
            cmd.Parameters.AddWithValue("@p4", data(j)(9))
            cmd.Parameters.AddWithValue("@p7", data(j)(10))
            cmd.Parameters.AddWithValue("@priv", data(j)(11))
            ' EnColegio True keeps these copies out of importaSIMCEBase, which reads only
            ' EnColegio = 0 rows from baseprof.
            cmd.Parameters.AddWithValue("@encol", True)
            Try
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM PruebasSIMCEBase WHERE IdPruebaBase = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO PruebasSIMCEBase(Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @pregc, @prega, @for, @nmin, @p4, @p7, @priv, @encol)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO PruebasSIMCEBase(Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @pregc, @prega, @for, @nmin, @p4, @p7, @priv, @encol)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies RelAsigGrad into baseprof keeping each IdRel by the gap-filling scheme. The IdRel
    ''' values that exportaDist, exportaEjesEnRel and exportaHabsEnRel copy unchanged then point at
    ''' rows with the same ids.
    ''' </summary>
    Public Shared Sub exportaRelAsigGrad(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdRel, IdAsignatura, IdGrado FROM RelAsigGrad ORDER BY IdRel"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las relaciones entre grados y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (@asig, @grad)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", data(j)(1))
            cmd.Parameters.AddWithValue("@grad", data(j)(2))
            Try
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "DELETE FROM RelAsigGrad WHERE IdRel = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (@asig, @grad)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las relaciones entre grados y asignaturas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) VALUES (@asig, @grad)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies the IdEje and IdSubeje pairs of RelEjesSubejes into baseprof unchanged, one INSERT
    ''' per pair, stopping at the first failure.
    ''' </summary>
    Public Shared Sub exportaRelEjesSubejes(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdEje, IdSubeje FROM RelEjesSubejes"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar las relaciones entre ejes y subejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO RelEjesSubejes(IdEje, IdSubeje) VALUES (@eje, @seje)"
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", data(j)(0))
            cmd.Parameters.AddWithValue("@seje", data(j)(1))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar las relaciones entre ejes y subejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies Subejes into baseprof keeping each IdSubeje by the gap-filling scheme of exportaEjes.
    ''' </summary>
    Public Shared Sub exportaSubejes(ByVal base As String, ByVal baseprof As String)
        data.Rows.Clear()
        data.Columns.Clear()

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdSubeje, Nombre, Activo FROM Subejes ORDER BY IdSubeje"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al exportar los subejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO Subejes(Nombre, Activo) VALUES (@nombre, @act)"
        k = 0
        For j = 0 To data.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", data(j)(1))
            cmd.Parameters.AddWithValue("@act", data(j)(2))
            Try
                While CInt(data(j)(0)) > k + 1
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' The id is written as a quoted string, which MySQL converts when comparing it
                    ' with the numeric IdSubeje.
                    cmd.CommandText = "DELETE FROM Subejes WHERE IdSubeje = '" & (k + 1).ToString & "'"
                    cmd.ExecuteNonQuery()
                    cmd.CommandText = "INSERT INTO Subejes(Nombre, Activo) VALUES (@nombre, @act)"
                    cn.Close()
                    k += 1
                End While
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
                k += 1
            Catch ex As Exception
                MsgBox("Se produjo un error al exportar los subejes. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cmd.CommandText = "INSERT INTO Subejes(Nombre, Activo) VALUES (@nombre, @act)"
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Imports the teacher's own questions, those with EnColegio = 0 in baseprof, into base. It
    ''' loads the existing id mappings and the teacher's serie. Each question without a mapping is
    ''' then inserted into base, its six RTF files are copied under the new id, and the pair (serie,
    ''' teacher id, new id) is recorded in PreguntasProfesor. relpreg is not reloaded during the
    ''' loop, so the new mappings are not in it afterwards.
    ''' </summary>
    Public Shared Sub importaPregBase(ByVal base As String, ByVal baseprof As String, ByVal rtf As String, ByVal rutadata As String)
        relpreg = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        ' Mapping rows of every serie are loaded; the loop below narrows them to the teacher's
        ' serie.
        cmd.CommandText = "SELECT * FROM PreguntasProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relpreg)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable

        cn.ConnectionString = baseprof
        cmd.Connection = cn
        ' Only EnColegio = 0 rows are read, so questions that came from base, which carry
        ' EnColegio True, are not sent back.
        cmd.CommandText = "SELECT IdPregunta, Nombre, IdEje, IdSubeje, IdHabilidad, Dificultad, Corr, NAlt, EnColegio, IdRel, DificultadM, IdProfesor FROM PreguntasBase WHERE EnColegio = 0 ORDER BY IdPregunta"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' ExecuteScalar returns the first column of the first row of the Serie table.
        cmd.CommandText = "SELECT Serie FROM Serie"
        serie = ""
        Try
            ' Reads the teacher's serie from baseprof. If that fails, the import stops before
            ' anything is written to base.
            cn.Open()
            serie = CStr(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        ' From here on every statement goes to base.
        cn.ConnectionString = base
        cmd.Connection = cn
        For Each row As DataRow In data.Rows
            ' The serie and the teacher's IdPregunta identify a question already imported. Such a
            ' question is skipped, so a second run does not duplicate a question whose mapping was
            ' recorded.
            relpreg.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPregProf = " & row("IdPregunta").ToString
            If relpreg.DefaultView.ToTable.Rows.Count = 0 Then
                ' The INSERT text is set inside the loop because the read-back and mapping insert
                ' below replace CommandText for every imported question.
                cmd.CommandText = "INSERT INTO PreguntasBase(Nombre, IdEje, IdSubeje, IdHabilidad, Dificultad, Corr, NAlt, EnColegio, IdRel, DificultadM, IdProfesor) VALUES (@nombre, @eje, @seje, @hab, @dif, @corr, @nalt, @encol, @rel, @difm, @prof)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nombre", row("Nombre"))
                cmd.Parameters.AddWithValue("@eje", row("IdEje"))
                cmd.Parameters.AddWithValue("@seje", row("IdSubeje"))
                cmd.Parameters.AddWithValue("@hab", row("IdHabilidad"))
                cmd.Parameters.AddWithValue("@dif", row("Dificultad"))
                cmd.Parameters.AddWithValue("@corr", row("Corr"))
                cmd.Parameters.AddWithValue("@nalt", row("NAlt"))
                ' The copy in base is marked EnColegio True whatever the teacher row held.
                cmd.Parameters.AddWithValue("@encol", True)
                cmd.Parameters.AddWithValue("@rel", row("IdRel"))
                cmd.Parameters.AddWithValue("@difm", row("DificultadM"))
                cmd.Parameters.AddWithValue("@prof", row("IdProfesor"))
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' LastInsertedId is read before Close, on the connection that ran this INSERT.
                    id = cmd.LastInsertedId
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                ' The new id is taken from the insert above and read back by that IdPregunta.
                cmd.CommandText = "SELECT IdPregunta FROM PreguntasBase WHERE IdPregunta = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id)
                Try
                    cn.Open()
                    ' If the read-back fails, the message shows and id keeps the value from
                    ' LastInsertedId, so the file copies and the mapping still go ahead.
                    id = CInt(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try

                ' Example: teacher question 7 that became 152 in base copies rutadata &
                ' 7_Pregunta.rtf to rtf & 152_Pregunta.rtf, and likewise for the five
                ' alternatives. The copies are outside any Try, so a missing file raises out of
                ' the method after the question row is in base but before its mapping is recorded.
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_Pregunta.rtf", rtf & id.ToString & "_Pregunta.rtf", True)
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_ALtA.rtf", rtf & id.ToString & "_ALtA.rtf", True)
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_ALtB.rtf", rtf & id.ToString & "_ALtB.rtf", True)
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_ALtC.rtf", rtf & id.ToString & "_ALtC.rtf", True)
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_ALtD.rtf", rtf & id.ToString & "_ALtD.rtf", True)
                System.IO.File.Copy(rutadata & row("IdPregunta").ToString & "_ALtE.rtf", rtf & id.ToString & "_ALtE.rtf", True)

                ' The mapping row ties the teacher's id to the new id, and later imports translate
                ' question ids through it. A failure here only shows a message, and the loop goes
                ' on.
                cmd.CommandText = "INSERT INTO PreguntasProfesor(Serie, IdPregProf, IdPregunta) VALUES (@serie, @pregprof, @preg)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@serie", serie)
                cmd.Parameters.AddWithValue("@pregprof", row("IdPregunta"))
                cmd.Parameters.AddWithValue("@preg", id)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Imports the teacher's question-to-group links from baseprof into base, translating both ids
    ''' through the mappings saved by importaGrupos and importaPregBase. A pair is inserted only
    ''' when base does not already have it. serie must already be set by one of those imports.
    ''' </summary>
    Public Shared Sub importaPregEnGrupo(ByVal base As String, ByVal baseprof As String)
        relpreg = New DataTable
        relgrup = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        ' Both mapping tables are read fresh from base, so they include rows written by
        ' importaPregBase and importaGrupos before this call.
        cmd.CommandText = "SELECT * FROM PreguntasProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relpreg)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las preguntas en grupos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cmd.CommandText = "SELECT * FROM GruposProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relgrup)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        ' The ordering also decides which earlier id is reused when a lookup below finds nothing.
        cmd.CommandText = "SELECT IdGrupo, IdPregunta FROM PreguntaEnGrupo ORDER BY IdGrupo ASC, IdPregunta ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        For Each row As DataRow In data.Rows
            ' Cleared at the top of each pair because both values are added again below.
            cmd.Parameters.Clear()
            relgrup.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdGrupProf = " & row("IdGrupo").ToString
            relpreg.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPregProf = " & row("IdPregunta").ToString
            ' @gr takes the mapped group id only when exactly one mapping matches; otherwise id
            ' keeps whatever value it had, from the previous pair or an earlier method.
            If relgrup.DefaultView.ToTable.Rows.Count = 1 Then id = CLng(relgrup.DefaultView.ToTable()(0)("IdGrupo"))
            cmd.Parameters.AddWithValue("@gr", id)
            ' AddWithValue has already stored id's Long value for @gr, so reusing id here does not
            ' change @gr. @pr takes the first mapping when one or more match, and otherwise the
            ' value just used for @gr.
            If relpreg.DefaultView.ToTable.Rows.Count > 0 Then id = CLng(relpreg.DefaultView.ToTable()(0)("IdPregunta"))
            cmd.Parameters.AddWithValue("@pr", id)
            ' CommandText is set after the parameters and again on every pass, since the INSERT
            ' below replaces it.
            cmd.CommandText = "SELECT COUNT(*) FROM PreguntaEnGrupo WHERE IdGrupo = @gr AND IdPregunta = @pr"
            Try
                cn.Open()
                ' Counting first keeps a pair that base already has from being inserted twice; the
                ' count and the insert run on one open connection.
                If CInt(cmd.ExecuteScalar) = 0 Then
                    cmd.CommandText = "INSERT INTO PreguntaEnGrupo(IdGrupo, IdPregunta) VALUES (@gr, @pr)"
                    cmd.ExecuteNonQuery()
                End If
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same flow as importaPregBase, for groups: insert with EnColegio True, take the new id from
    ''' the insert, copy the statement file under it, then record the id pair. Here a failed group insert
    ''' ends the whole import.
    ''' </summary>
    Public Shared Sub importaGrupos(ByVal base As String, ByVal baseprof As String, ByVal rtf As String, ByVal rutadata As String)
        relgrup = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM GruposProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relgrup)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        ' Only the teacher's own groups, those with EnColegio = 0, are read from baseprof.
        cmd.CommandText = "SELECT IdGrupo, Nombre, EnColegio FROM Grupos WHERE EnColegio = 0 ORDER BY IdGrupo"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cmd.CommandText = "SELECT Serie FROM Serie"
        ' Both this method and importaPregBase set serie from the same Serie table; the later test
        ' imports use it without reading it again.
        serie = ""
        Try
            cn.Open()
            serie = CStr(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        For Each row As DataRow In data.Rows
            ' The pair of serie and teacher group id marks a group already imported, which is then
            ' skipped.
            relgrup.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdGrupProf = " & row("IdGrupo").ToString
            If relgrup.DefaultView.ToTable.Rows.Count = 0 Then
                ' Set inside the loop because the read-back and mapping insert replace CommandText
                ' for each imported group.
                cmd.CommandText = "INSERT INTO Grupos(Nombre, EnColegio) VALUES (@nombre, @encol)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nombre", row("Nombre"))
                cmd.Parameters.AddWithValue("@encol", True)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    id = cmd.LastInsertedId
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                cmd.CommandText = "SELECT IdGrupo FROM Grupos WHERE IdGrupo = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id)
                Try
                    cn.Open()
                    ' A failed read-back leaves id as given by LastInsertedId.
                    id = CInt(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try

                ' Example: teacher group 3 that became 41 in base copies rutadata &
                ' 3_EnunciadoGrupoPreguntas.rtf to rtf & 41_EnunciadoGrupoPreguntas.rtf.
                System.IO.File.Copy(rutadata & row("IdGrupo").ToString & "_EnunciadoGrupoPreguntas.rtf", rtf & id.ToString & "_EnunciadoGrupoPreguntas.rtf", True)

                ' relgrup is not reloaded here, but importaPregEnGrupo reloads GruposProfesor and
                ' finds this mapping there.
                cmd.CommandText = "INSERT INTO GruposProfesor(Serie, IdGrupProf, IdGrupo) VALUES (@serie, @grupprof, @grup)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@serie", serie)
                cmd.Parameters.AddWithValue("@grupprof", row("IdGrupo"))
                cmd.Parameters.AddWithValue("@grup", id)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Imports the teacher's Curr tests with EnColegio = 0 from baseprof into base. Tests already
    ''' mapped for serie in PruebasCurrProfesor are skipped, and serie is taken as importaPregBase
    ''' or importaGrupos left it rather than read here. Each new test gets its statement file under
    ''' the new id, and importaFormas and importaDistPr bring in its forms and question
    ''' distribution.
    ''' </summary>
    Public Shared Sub importaCurrBase(ByVal base As String, ByVal baseprof As String, ByVal rtf As String, ByVal rutadata As String)
        relprue = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM PruebasCurrProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relprue)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        ' Every listed column except IdPruebaBase and EnColegio is passed to the INSERT unchanged,
        ' and EnColegio is set True.
        cmd.CommandText = "SELECT IdPruebaBase, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, EnColegio FROM PruebasCurrBase WHERE EnColegio = 0 ORDER BY IdPruebaBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        ' The loop's own statements all go to base; the nested calls switch cn to baseprof and
        ' back to base.
        cn.ConnectionString = base
        cmd.Connection = cn
        For Each row As DataRow In data.Rows
            ' relprue is filtered on IdPruebaProf with the serie held in the shared field.
            relprue.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPruebaProf = " & row("IdPruebaBase").ToString
            If relprue.DefaultView.ToTable.Rows.Count = 0 Then
                cmd.CommandText = "INSERT INTO PruebasCurrBase(Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, EnColegio) VALUES (@nombre, @rel, @prof, @fecha, @pregc, @prega, @for, @nmin, @p4, @p7, @des, @priv, @encol)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nombre", row("Nombre"))
                cmd.Parameters.AddWithValue("@rel", row("IdRel"))
                cmd.Parameters.AddWithValue("@prof", row("IdProfesor"))
                cmd.Parameters.AddWithValue("@fecha", row("Fecha"))
                cmd.Parameters.AddWithValue("@pregc", row("PregC"))
                cmd.Parameters.AddWithValue("@prega", row("PregA"))
                cmd.Parameters.AddWithValue("@for", row("Formas"))
                cmd.Parameters.AddWithValue("@nmin", row("NotaMin"))
                cmd.Parameters.AddWithValue("@p4", row("P4"))
                cmd.Parameters.AddWithValue("@p7", row("P7"))
                cmd.Parameters.AddWithValue("@des", row("Des"))
                cmd.Parameters.AddWithValue("@priv", row("Priv"))
                cmd.Parameters.AddWithValue("@encol", True)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    id = cmd.LastInsertedId
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                ' As in the question import, the id comes from the insert and is read back.
                cmd.CommandText = "SELECT IdPruebaBase FROM PruebasCurrBase WHERE IdPruebaBase = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id)
                Try
                    cn.Open()
                    id = CLng(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try

                ' rutadata is the folder of the teacher's files and rtf the folder of base's
                ' files, both used as prefixes.
                System.IO.File.Copy(rutadata & row("IdPruebaBase").ToString & "_EnunciadoPrueba.rtf", rtf & id.ToString & "_EnunciadoPrueba.rtf", True)
                ' Forms and distribution need the new id, so they run after the insert and the
                ' read-back. Both calls leave cn pointed at base and overwrite cmd's text and
                ' parameters. The next iteration sets both again before using them.
                importaFormas(base, baseprof, "Curr", CLng(row("IdPruebaBase")), id)
                importaDistPr(base, baseprof, "Curr", CLng(row("IdPruebaBase")), id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Imports the teacher's PSU tests from baseprof into base as importaCurrBase does for Curr
    ''' tests, with the PSU columns IdEnsayo, Anno and PregME in place of IdRel and Des.
    ''' </summary>
    Public Shared Sub importaPSUBase(ByVal base As String, ByVal baseprof As String, ByVal rtf As String, ByVal rutadata As String)
        relprue = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM PruebasPSUProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relprue)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, EnColegio FROM PruebasPSUBase WHERE EnColegio = 0 ORDER BY IdPruebaBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        ' This loop keeps enumerating the table read above even though importaFormas and
        ' importaDistPr replace data inside it.
        For Each row As DataRow In data.Rows
            relprue.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPruebaProf = " & row("IdPruebaBase").ToString
            If relprue.DefaultView.ToTable.Rows.Count = 0 Then
                cmd.CommandText = "INSERT INTO PruebasPSUBase(Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @for, @nmin, @p4, @p7, @año, @pregme, @priv, @encol)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nombre", row("Nombre"))
                cmd.Parameters.AddWithValue("@ens", row("IdEnsayo"))
                cmd.Parameters.AddWithValue("@prof", row("IdProfesor"))
                cmd.Parameters.AddWithValue("@fecha", row("Fecha"))
                cmd.Parameters.AddWithValue("@for", row("Formas"))
                cmd.Parameters.AddWithValue("@nmin", row("NotaMin"))
                cmd.Parameters.AddWithValue("@p4", row("P4"))
                cmd.Parameters.AddWithValue("@p7", row("P7"))
                cmd.Parameters.AddWithValue("@año", row("Anno"))
                cmd.Parameters.AddWithValue("@pregme", row("PregME"))
                cmd.Parameters.AddWithValue("@priv", row("Priv"))
                cmd.Parameters.AddWithValue("@encol", True)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    id = cmd.LastInsertedId
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                cmd.CommandText = "SELECT IdPruebaBase FROM PruebasPSUBase WHERE IdPruebaBase = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id)
                Try
                    cn.Open()
                    id = CLng(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try

                System.IO.File.Copy(rutadata & row("IdPruebaBase").ToString & "_EnunciadoPrueba.rtf", rtf & id.ToString & "_EnunciadoPrueba.rtf", True)
                ' prueba is the teacher's test id, used to read that test's rows in baseprof; id
                ' is the new test id in base, written on the copied rows.
                importaFormas(base, baseprof, "PSU", CLng(row("IdPruebaBase")), id)
                importaDistPr(base, baseprof, "PSU", CLng(row("IdPruebaBase")), id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Imports the teacher's SIMCE tests from baseprof into base following importaCurrBase, with
    ''' IdEnsayo, PregC and PregA among the copied columns.
    ''' </summary>
    Public Shared Sub importaSIMCEBase(ByVal base As String, ByVal baseprof As String, ByVal rtf As String, ByVal rutadata As String)
        relprue = New DataTable
        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM PruebasSIMCEProfesor"
        da.SelectCommand = cmd
        Try
            da.Fill(relprue)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar los grupos de preguntas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdPruebaBase, Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, EnColegio FROM PruebasSIMCEBase WHERE EnColegio = 0 ORDER BY IdPruebaBase"
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        For Each row As DataRow In data.Rows
            relprue.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPruebaProf = " & row("IdPruebaBase").ToString
            If relprue.DefaultView.ToTable.Rows.Count = 0 Then
                cmd.CommandText = "INSERT INTO PruebasSIMCEBase(Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, EnColegio) VALUES (@nombre, @ens, @prof, @fecha, @pregc, @prega, @for, @nmin, @p4, @p7, @priv, @encol)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nombre", row("Nombre"))
                cmd.Parameters.AddWithValue("@ens", row("IdEnsayo"))
                cmd.Parameters.AddWithValue("@prof", row("IdProfesor"))
                cmd.Parameters.AddWithValue("@fecha", row("Fecha"))
                cmd.Parameters.AddWithValue("@pregc", row("PregC"))
                cmd.Parameters.AddWithValue("@prega", row("PregA"))
                cmd.Parameters.AddWithValue("@for", row("Formas"))
                cmd.Parameters.AddWithValue("@nmin", row("NotaMin"))
                cmd.Parameters.AddWithValue("@p4", row("P4"))
                cmd.Parameters.AddWithValue("@p7", row("P7"))
                cmd.Parameters.AddWithValue("@priv", row("Priv"))
                cmd.Parameters.AddWithValue("@encol", True)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    id = cmd.LastInsertedId
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Exit Sub
                End Try

                cmd.CommandText = "SELECT IdPruebaBase FROM PruebasSIMCEBase WHERE IdPruebaBase = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id)
                Try
                    cn.Open()
                    id = CLng(cmd.ExecuteScalar)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try

                ' Forms are imported before the distribution, and each call reads and writes only
                ' the rows of this one test.
                System.IO.File.Copy(rutadata & row("IdPruebaBase").ToString & "_EnunciadoPrueba.rtf", rtf & id.ToString & "_EnunciadoPrueba.rtf", True)
                importaFormas(base, baseprof, "SIMCE", CLng(row("IdPruebaBase")), id)
                importaDistPr(base, baseprof, "SIMCE", CLng(row("IdPruebaBase")), id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the FormasPrueba&lt;tipo&gt; rows of one teacher test from baseprof into base,
    ''' rewriting IdPruebaBase from prueba to pruebanueva. Forma, Pregunta and the A to E values are
    ''' copied unchanged. The method ends with cn pointed at base.
    ''' </summary>
    Public Shared Sub importaFormas(ByVal base As String, ByVal baseprof As String, ByVal tipo As String, ByVal prueba As Long, ByVal pruebanueva As Long)
        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        ' Reads from baseprof by the teacher's test id, not the new one.
        cmd.CommandText = "SELECT IdPruebaBase, Forma, Pregunta, A, B, C, D, E FROM FormasPrueba" & tipo & " WHERE IdPruebaBase = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba)
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar la distribución por forma de las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        ' tipo is joined into the table name, so tipo PSU writes FormasPruebaPSU.
        cmd.CommandText = "INSERT INTO FormasPrueba" & tipo & "(IdPruebaBase, Forma, Pregunta, A, B, C, D, E) VALUES (@id, @fo, @pr, @a, @b, @c, @d, @e)"
        ' One INSERT per row, each with its own open and close. A failure stops the copy and
        ' leaves the rows already inserted.
        For Each row As DataRow In data.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", pruebanueva)
            cmd.Parameters.AddWithValue("@fo", row("Forma"))
            cmd.Parameters.AddWithValue("@pr", row("Pregunta"))
            cmd.Parameters.AddWithValue("@a", row("A"))
            cmd.Parameters.AddWithValue("@b", row("B"))
            cmd.Parameters.AddWithValue("@c", row("C"))
            cmd.Parameters.AddWithValue("@d", row("D"))
            cmd.Parameters.AddWithValue("@e", row("E"))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al importar la distribución por forma de las pruebas. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Copies the DistribucionPrueba&lt;tipo&gt; rows of one teacher test into base, setting
    ''' IdPruebaBase to pruebanueva. Each IdPregunta is translated from the teacher's id to the base
    ''' id through relpreg and the shared serie. relpreg must already hold the mappings of the
    ''' questions used, since it is not reloaded here.
    ''' </summary>
    Public Shared Sub importaDistPr(ByVal base As String, ByVal baseprof As String, ByVal tipo As String, ByVal prueba As Long, ByVal pruebanueva As Long)
        data = New DataTable
        cn.ConnectionString = baseprof
        cmd.Connection = cn
        cmd.CommandText = "SELECT IdPruebaBase, Pregunta, IdPregunta FROM DistribucionPrueba" & tipo & " WHERE IdPruebaBase = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", prueba)
        da.SelectCommand = cmd
        Try
            da.Fill(data)
        Catch ex As Exception
            MsgBox("Se produjo un error al importar las distribuciones de preguntas en pruebas " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Exit Sub
        End Try

        cn.ConnectionString = base
        cmd.Connection = cn
        cmd.CommandText = "INSERT INTO DistribucionPrueba" & tipo & "(IdPruebaBase, Pregunta, IdPregunta) VALUES (@id, @preg, @idpreg)"
        ' preg is declared outside the loop, so a row whose question has no mapping is written
        ' with the previous row's translated id, or 0 on the first row.
        Dim preg As Long = 0

        For Each row As DataRow In data.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", pruebanueva)
            cmd.Parameters.AddWithValue("@preg", row("Pregunta"))
            relpreg.DefaultView.RowFilter = "Serie = '" & serie & "' AND IdPregProf = " & row("IdPregunta").ToString
            ' Example: with a mapping (serie, IdPregProf 7, IdPregunta 152), a row for teacher
            ' question 7 is written with IdPregunta 152.
            If relpreg.DefaultView.ToTable.Rows.Count > 0 Then preg = CLng(relpreg.DefaultView.ToTable()(0)("IdPregunta"))
            cmd.Parameters.AddWithValue("@idpreg", preg)
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al importar las distribuciones de preguntas en pruebas " & tipo & ". Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                Exit Sub
            End Try
        Next
    End Sub

End Class
