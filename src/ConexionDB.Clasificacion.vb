' Recomputes students' classification levels in the NivelAlumno table from their average marks,
' using two cutoffs: an average up to c1 gives level 1, up to c2 gives level 2, and above c2 gives
' level 3. One routine relabels every stored row in bulk. Another rebuilds one student's level
' history for one subject relation from a given date onward: it deletes those rows, then inserts a
' row for each later test date. All methods share the class's cn, cmd and da objects and reset the
' connection string, command text and parameters before using them, so calls must not run at the
' same time.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB

    ''' <summary>
    ''' Three UPDATEs run in order over every NivelAlumno row using the stored Prom. With c1 = 4.0
    ''' and c2 = 5.5, a Prom of 5.0 gets level 2. A failure in the first or second update exits
    ''' before the later ones run, so rows can be left partly relabelled. If c1 is greater than c2,
    ''' the middle update matches nothing.
    ''' </summary>
    Public Shared Sub updateClas(ByVal rutacn As String, ByVal c1 As Decimal, ByVal c2 As Decimal)
        Dim linecount As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The shared cmd may still hold parameters from an earlier call. The same @c1 and @c2 then
        ' serve all three statements.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@c1", c1)
        cmd.Parameters.AddWithValue("@c2", c2)
        cmd.CommandText = "UPDATE NivelAlumno SET Niv = '1' WHERE Prom <= @c1"
        Try
            cn.Open()
            linecount = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
            cn.Close()
            Exit Sub
        End Try
        cmd.CommandText = "UPDATE NivelAlumno SET Niv = '2' WHERE Prom > @c1 AND Prom <= @c2"
        Try
            cn.Open()
            linecount = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
            cn.Close()
            Exit Sub
        End Try
        cmd.CommandText = "UPDATE NivelAlumno SET Niv = '3' WHERE Prom > @c2"
        Try
            cn.Open()
            linecount = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
            cn.Close()
        End Try
    End Sub

    Public Shared Sub updateClasCorr(ByVal rutacn As String, ByVal c1 As Decimal, ByVal c2 As Decimal, ByVal alumno As Integer, ByVal rel As Integer, ByVal tipo As String, ByVal fecha As DateTime)
        Dim linecount As Integer
        Dim table As DataTable = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim c As Integer
        ' For PSU and SIMCE, rel arrives as an essay id. It is replaced by the IdRel that this
        ' essay has at the student's grade, as returned by loadGradoAlumno.
        If tipo = "PSU" Or tipo = "SIMCE" Then
            c = loadGradoAlumno(rutacn, alumno)
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", rel)
            cmd.Parameters.AddWithValue("@grado", c)
            ' The table name is built from tipo, which can only be PSU or SIMCE here.
            cmd.CommandText = "SELECT R.IdRel FROM DistEnsayos" + tipo + " D INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel WHERE D.IdEnsayo = @ensayo AND R.IdGrado = @grado"
            da.SelectCommand = cmd
            Dim tab As New DataTable
            Try
                da.Fill(tab)
            Catch f As Exception

            End Try
            ' If the lookup finds no row or several, the method exits without changing anything. A
            ' failed Fill is swallowed and leaves tab empty, so it takes this path too.
            If tab.Rows.Count <> 1 Then
                Exit Sub
            Else
                rel = tab(0)(0)
            End If
        End If
        ' Rows from fecha onward are removed so they can be recomputed. Earlier rows are kept and
        ' still take part in the duplicate check further down.
        cmd.CommandText = "DELETE FROM NivelAlumno WHERE IdAlumno = @alumno AND IdRel = @rel AND Fecha >= @fecha"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)
        cmd.Parameters.AddWithValue("@rel", rel)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        Try
            cn.Open()
            linecount = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
            cn.Close()
            Exit Sub
        End Try
        Dim sql As String
        ' Collects the dates on which the student has any result for rel from fecha on, across
        ' five result sources. UNION merges a date found in several sources into a single row.
        sql = "(SELECT DISTINCT RC.Fecha AS f FROM ResultadosCurr RC INNER JOIN PruebasCurr PC ON RC.IdPrueba = PC.IdPrueba " +
                                            "WHERE RC.IdAlumno = @alumno AND PC.IdRel = @rel AND RC.Fecha >= @fecha"
        sql += " UNION SELECT DISTINCT RC.Fecha AS f FROM ResultadosDiag RC INNER JOIN PruebasDiag PC ON RC.IdPrueba = PC.IdPrueba " +
                                            "WHERE RC.IdAlumno = @alumno AND PC.IdRel = @rel AND RC.Fecha >= @fecha"

        sql += " UNION SELECT DISTINCT RL.Fecha AS f FROM ResultadosLibre RL INNER JOIN PruebasLibre PL ON RL.IdPrueba = PL.IdPrueba " +
                                                "WHERE RL.IdAlumno = @alumno AND PL.IdRel = @rel AND RL.Fecha >= @fecha"
        ' PSU and SIMCE dates count only when the essay covers exactly one distinct subject.
        sql += " UNION SELECT DISTINCT RP.Fecha AS f FROM ResultadosPSU RP INNER JOIN PruebasPSU PP ON RP.IdPrueba = PP.IdPrueba INNER JOIN DistEnsayosPSU DP ON PP.IdEnsayo = DP.IdEnsayo " +
                         "WHERE RP.IdAlumno = @alumno AND DP.IdRel = @rel AND 1 IN (SELECT COUNT(DISTINCT A.IdAsignatura) FROM DistEnsayosPSU D INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE " +
                             " D.IdEnsayo = PP.IdEnsayo) AND RP.Fecha >= @fecha"
        sql += " UNION SELECT DISTINCT RS.Fecha AS f FROM ResultadosSIMCE RS INNER JOIN PruebasSIMCE PS ON RS.IdPrueba = PS.IdPrueba INNER JOIN DistEnsayosSIMCE DS ON PS.IdEnsayo = DS.IdEnsayo " +
                         "WHERE RS.IdAlumno = @alumno AND DS.IdRel = @rel AND 1 IN (SELECT COUNT(DISTINCT A.IdAsignatura) FROM DistEnsayosSIMCE D INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE PS.IdEnsayo = D. IdEnsayo) AND RS.Fecha >= @fecha)"
        ' Ascending order makes the inserts below follow the chronology, which the latest-row
        ' check depends on.
        cmd.CommandText = "Select tabla.f FROM " + sql + " tabla ORDER BY tabla.f"
        da.SelectCommand = cmd
        Try
            da.Fill(table)
        Catch ex As Exception
            MsgBox("Se produjo un Error al obtener las fechas de las pruebas rendidas. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
            Exit Sub
        End Try
        Dim i As Integer
        For i = 0 To table.Rows.Count - 1
            ' Only @fecha changes in each pass. @alumno and @rel keep the values set before the
            ' DELETE.
            cmd.Parameters("@fecha").Value = table(i)(0)
            ' Each date gets the average of every mark up to and including that date, not only the marks
            ' on that date. UNION ALL keeps repeated marks so each one counts: marks 4.0, 6.0 and
            ' 6.0 average 5.33.
            sql = "(SELECT RC.Nota AS n FROM ResultadosCurr RC INNER JOIN PruebasCurr PC ON RC.IdPrueba = PC.IdPrueba " +
                                                "WHERE RC.IdAlumno = @alumno AND PC.IdRel = @rel AND RC.Fecha <= @fecha"
            sql += " UNION ALL SELECT RC.Nota AS n FROM ResultadosDiag RC INNER JOIN PruebasDiag PC ON RC.IdPrueba = PC.IdPrueba " +
                                                "WHERE RC.IdAlumno = @alumno AND PC.IdRel = @rel AND RC.Fecha <= @fecha"

            sql += " UNION ALL SELECT RL.Nota AS n FROM ResultadosLibre RL INNER JOIN PruebasLibre PL ON RL.IdPrueba = PL.IdPrueba " +
                                                    "WHERE RL.IdAlumno = @alumno AND PL.IdRel = @rel AND RL.Fecha <= @fecha"
            sql += " UNION ALL SELECT RP.Nota AS n FROM ResultadosPSU RP INNER JOIN PruebasPSU PP ON RP.IdPrueba = PP.IdPrueba INNER JOIN DistEnsayosPSU DP ON PP.IdEnsayo = DP.IdEnsayo " +
                             "WHERE RP.IdAlumno = @alumno AND DP.IdRel = @rel AND RP.Fecha <= @fecha"
            sql += " UNION ALL SELECT RS.Nota AS n FROM ResultadosSIMCE RS INNER JOIN PruebasSIMCE PS ON RS.IdPrueba = PS.IdPrueba INNER JOIN DistEnsayosSIMCE DS ON PS.IdEnsayo = DS.IdEnsayo " +
                         "WHERE RS.IdAlumno = @alumno AND DS.IdRel = @rel AND RS.Fecha <= @fecha)"
            cmd.CommandText = "SELECT AVG(tabla.n) FROM " + sql + " tabla"
            Dim notaprom As Double = 0
            Dim nivel As Integer = 1
            Try
                cn.Open()
                ' If the query or the conversion fails, the loop stops and the rows for the
                ' remaining dates are not written.
                notaprom = CDec(cmd.ExecuteScalar())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
                cn.Close()
                Exit For
            End Try
            ' Cases are tested top down, so an average of exactly c1 is level 1. With c1 = 4.0 and
            ' c2 = 5.5, an average of 5.33 gives level 2 and 5.6 gives level 3.
            Select Case notaprom
                Case Is <= c1
                    nivel = 1
                Case Is <= c2
                    nivel = 2
                Case Else
                    nivel = 3
            End Select
            ' The loop never clears the parameters, so @nota and @niv are added in the first pass
            ' and only updated after that.
            If cmd.Parameters.Contains("@nota") Then
                cmd.Parameters("@nota").Value = notaprom
            Else
                cmd.Parameters.AddWithValue("@nota", notaprom)
            End If
            If cmd.Parameters.Contains("@niv") Then
                cmd.Parameters("@niv").Value = nivel
            Else
                cmd.Parameters.AddWithValue("@niv", nivel)
            End If
            Try
                cn.Open()
                ' Compares against the student's most recent NivelAlumno row for this rel. If that
                ' row already has the same average and level, the count is non-zero and no INSERT
                ' is prepared. For averages of 5.0, 5.0 and 5.5 on three dates, only the first and
                ' third dates get rows.
                cmd.CommandText = "SELECT COUNT(*) FROM NivelAlumno N WHERE N.IdAlumno = @alumno AND N.IdRel = @rel AND N.Prom = @nota AND N.Niv = @niv AND N.Fecha IN (SELECT MAX(N2.Fecha) FROM NivelAlumno N2 WHERE N2.IdAlumno = @alumno AND N2.IdRel = @rel)"
                If CInt(cmd.ExecuteScalar) = 0 Then
                    cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@alumno, @rel, @niv, @fecha, @nota)"
                End If
                ' Runs the INSERT when one was prepared. Otherwise it simply re-runs the COUNT
                ' query, which changes nothing.
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al actualizar las clasificaciones. Error: " & ErrorToString(), vbOKOnly + vbCritical, "Error")
                cn.Close()
                Exit For
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Returns the earliest Fecha stored in NivelAlumno, and Today when the query fails.
    ''' </summary>
    Public Shared Function fechaMin(ByVal rutacn As String) As Date
        fechaMin = Today
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT MIN(Fecha) FROM NivelAlumno"
        Try
            cn.Open()
            ' On an empty table MIN returns NULL. Converting it to Date throws, and the handler
            ' leaves the Today default in place.
            fechaMin = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
    End Function

End Class
