' Builds the empty skeleton of a per-category results table for one test, read from a MySQL
' database. The category kind (tiporep) and the test family (tipo) together choose one SELECT, and
' most branches splice these strings into table and column names. Every query returns one row per
' category with its question count, typed zero columns B, M, O and PB with their percentages, and
' an empty Logro column. The function works through the class's shared connection, command and
' adapter, so it resets the connection string and parameters on each call before filling. If the
' fill fails it shows a message box and returns early; otherwise it sets a default view sort keyed
' to the category column.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB
    Public Shared Function repGenESHInit(ByVal rutacn As String, ByVal tiporep As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        ' This table is what is returned in every case, including when the fill fails.
        Dim dt As New DataTable
        ' The connection string is reassigned on every call because cn is shared; consecutive
        ' calls can therefore point at different databases.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout is measured in seconds, and this value applies to every later use of the
        ' shared command as well.
        cmd.CommandTimeout = 999999
        ' Habilidad reports build the category table name as tiporep & "es", giving Habilidades,
        ' and the id column as IdHabilidad.
        If tiporep = "Habilidad" Then
            If tipo = "Libre" Then
                ' Libre is the only family whose filter sums eight option columns, A through H;
                ' the others sum A through E. Rows whose option columns sum to zero, rows from a
                ' Forma other than '1', and category ids of 0 or 1 never reach COUNT. The CASTs
                ' fix column types in the filled DataTable: integer for the counts, decimal for
                ' the percentages, with DECIMAL(4,2) holding at most 99.99 on the server side.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "es ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
            Else
                ' In the TP family, skills come from TP_AprendizajeEsperado joined on IDTP_AE. The
                ' first column is named TP_IDAE rather than IdHabilidad, and the label comes from
                ' Clave, although it is still aliased as 'Habilidad'.
                If tipo = "TP" Then
                    cmd.CommandText = "SELECT ESH.TP_IDAE, ESH.Clave AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_AprendizajeEsperado ESH ON D.IDTP_AE = ESH.TP_IDAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.TP_IDAE > 1 GROUP BY ESH.TP_IDAE, ESH.Clave ORDER BY ESH.Clave"
                Else
                    ' These four families share the Libre query shape, with the five-option
                    ' filter.
                    If tipo = "Curr" Or tipo = "Diag" Or tipo = "Test" Or tipo = "PME" Then
                        cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "es ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
                    Else
                        If tipo = "PTU" Then
                            ' Table names are fixed here. IdHabilidades is aliased to IdHabilidad
                            ' so the first column's name matches the generic branches, and ORDER
                            ' BY resolves tiporep to the 'Habilidad' alias.
                            cmd.CommandText = "SELECT DISTINCT ESH.IdHabilidades as IdHabilidad, ESH.Nombre AS 'Habilidad', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM RespuestasPTU R INNER JOIN EjesHabsPTU D ON R.IdPrueba = D.IdPrueba INNER JOIN HabilidadesPTU ESH ON D.Id" & tiporep & " = ESH.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidades > 1 GROUP BY ESH.IdHabilidades, ESH.Nombre ORDER BY " & tiporep
                        Else
                            If tipo = "Universitario" Then
                                ' This is the same shape as PTU, but it reads the Universitario
                                ' answer, item and skill tables.
                                cmd.CommandText = "SELECT DISTINCT ESH.IdHabilidades as IdHabilidad, ESH.Nombre AS 'Habilidad', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM RespuestasUniversitario R INNER JOIN EjesHabsUniversitario D ON R.IdPrueba = D.IdPrueba INNER JOIN HabilidadesUniversitario ESH ON D.Id" & tiporep & " = ESH.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidades > 1 GROUP BY ESH.IdHabilidades, ESH.Nombre ORDER BY " & tiporep
                            Else
                                ' Any other tipo lands here, for example SIMCE or PSU. Each label
                                ' is prefixed with the subject name: subject "X" and skill "Y"
                                ' give "(X) Y". The subquery limits skills to the IdRel values of
                                ' the essay that contains test @prueba. Because RA.IdRel is in
                                ' GROUP BY, a skill linked through two relations produces two
                                ' rows, each with its own count.
                                cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", CONCAT('(',A.Nombre,') ',ESH.Nombre) AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "es ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN HabsEnRel HR ON ESH.Id" & tiporep & " = HR.Id" & tiporep & " INNER JOIN RelAsigGrad RA ON HR.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE HR.IdRel in (SELECT IdRel FROM DistEnsayos" & tipo & " D inner join Pruebas" & tipo & " P on P.IdEnsayo=D.IdEnsayo where P.IdPrueba=@prueba) and R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel ORDER BY " & tiporep
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf tiporep = "OAE" Then
            ' For OAE, the category table name is tiporep itself, so the join targets table OAE on
            ' IdOAE. Only the Curr, SIMCE and TP families have a query in this branch.
            If tipo = "Curr" Or tipo = "SIMCE" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & " ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf tipo = "TP" Then
                ' TP objectives come from TP_OA on IDTP_OA, and Clave serves as the 'OAE' label.
                cmd.CommandText = "SELECT ESH.IDTP_OA, ESH.Clave AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_OA ESH ON D.IDTP_OA = ESH.IDTP_OA WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IDTP_OA > 1 GROUP BY ESH.IDTP_OA, ESH.Clave ORDER BY ESH.Clave"
            End If
        ElseIf tiporep = "Indicador" Then
            ' Indicators live in IndicadoresEvaluacion, but the id column and the label alias
            ' still come from tiporep: IdIndicador and 'Indicador'.
            If tipo = "Curr" Or tipo = "SIMCE" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN IndicadoresEvaluacion ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
            End If
        ElseIf tiporep = "Area" Then
            ' Area rows also carry D.IdEje and the Eje name placed before Logro. Because the eje
            ' is grouped, an area whose items sit under two ejes yields two rows. Rows are ordered
            ' by eje, then by area name, and the filter uses the eight-option sum A through H.
            If tipo = "Libre" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje, E.Nombre AS 'Eje', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN Ejes E ON D.IdEje = E.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            Else
                ' This is the Libre Area query with the five-option filter, and PSU is accepted
                ' here as well.
                If tipo = "Diag" Or tipo = "Test" Or tipo = "PSU" Or tipo = "PME" Then
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje, E.Nombre AS 'Eje', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN Ejes E ON D.IdEje = E.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
                Else
                    If tipo = "PTU" Then
                        ' This branch uses the AreasPTU and EjesPTU tables; EjesPTU's key is
                        ' IdEjes, not IdEje. ORDER BY uses the output aliases Eje and Area.
                        cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje , E.Nombre AS 'Eje', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "sPTU ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN EjesPTU E ON D.IdEje = E.IdEjes WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje , Area "
                    Else
                        If tipo = "Universitario" Then
                            ' This is the same as the PTU Area query, over AreasUniversitario and
                            ' EjesUniversitario.
                            cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje , E.Nombre AS 'Eje', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "sUniversitario ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN EjesUniversitario E ON D.IdEje = E.IdEjes WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje , Area "
                        Else
                            ' The eje label is prefixed with the subject, reached through
                            ' RelEjesAreas, EjesEnRel and RelAsigGrad. Unlike the generic
                            ' Habilidad query, no subquery ties the relations to the test's essay.
                            ' Grouping by RA.IdRel splits an area into one row per matching
                            ' relation.
                            cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje , CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Eje', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN RelEjesAreas ES ON ESH.Id" & tiporep & " = ES.Id" & tiporep & " INNER JOIN EjesEnRel ER ON ES.IdEje = ER.IdEje INNER JOIN Ejes E ON D.IdEje = E.IdEje INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel, D.IdEje, E.Nombre ORDER BY Eje , Area "
                        End If
                    End If
                End If
            End If
        ElseIf tiporep = "Eje" Then
            ' For Eje, the table name is tiporep & "s", giving Ejes, keyed on IdEje. This branch
            ' is Libre only, so it uses the eight-option filter.
            If tipo = "Libre" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
            Else
                ' This branch has the same shape as Libre with the five-option filter.
                If tipo = "Diag" Or tipo = "Test" Or tipo = "PME" Then
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
                Else
                    ' TP ejes reuse the TP_OA table that the OAE TP branch uses. The first column
                    ' is IDTP_OA and Clave is aliased as 'Eje'.
                    If tipo = "TP" Then
                        cmd.CommandText = "SELECT ESH.IDTP_OA, ESH.Clave AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_OA ESH ON D.IDTP_OA = ESH.IDTP_OA WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IDTP_OA > 1 GROUP BY ESH.IDTP_OA, ESH.Clave ORDER BY ESH.Clave"
                    Else
                        ' For Curr and SIMCE, ejes are not read from the item rows directly. Each
                        ' item's OAE is mapped through RelEjesOAE to its ejes, so an OAE tied to
                        ' two ejes counts its questions under both. Rows are dropped when the OAE
                        ' id or the eje id is 1 or less.
                        If tipo = "Curr" Or tipo = "SIMCE" Then
                            cmd.CommandText = "Select Ejes.IdEje, Ejes.Nombre As 'Eje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAE ESH on D.IdOAE = ESH.IdOAE INNER JOIN RelEjesOAE on RelEjesOAE.IdOAE=ESH.IdOAE INNER JOIN Ejes ON RelEjesOAE.IdEje = Ejes.IdEje WHERE ESH.IdOAE>1 and R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND Ejes.IdEje > 1 GROUP BY Ejes.IdEje, Ejes.Nombre ORDER BY Ejes.Nombre"
                        Else
                            If tipo = "PTU" Then
                                ' Appending "s" turns IdEje into IdEjes, the PTU table's key, and
                                ' the SELECT aliases it back to IdEje. The join still reads
                                ' D.IdEje from EjesHabsPTU.
                                cmd.CommandText = "SELECT DISTINCT ESH.IdEjes as Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "sPTU ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & "s WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & "s > 1 GROUP BY ESH.Id" & tiporep & "s, ESH.Nombre ORDER BY " & tiporep
                            Else
                                If tipo = "Universitario" Then
                                    ' This is the same as the PTU Eje query, over
                                    ' EjesUniversitario.
                                    cmd.CommandText = "SELECT DISTINCT ESH.IdEjes as Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "sUniversitario ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & "s WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & "s > 1 GROUP BY ESH.Id" & tiporep & "s, ESH.Nombre ORDER BY " & tiporep
                                Else
                                    ' The generic families prefix each eje with its subject
                                    ' through EjesEnRel and RelAsigGrad. As with the other generic
                                    ' branches, grouping by RA.IdRel can give one row per relation
                                    ' for the same eje.
                                    cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", CONCAT('(', A.Nombre,') ',ESH.Nombre) AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "s ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN EjesEnRel ER ON ESH.Id" & tiporep & " = ER.Id" & tiporep & " INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel ORDER BY " & tiporep
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf tiporep = "OAH" Then
            ' OAH, and any tiporep not matched above, end up with the sort at the end of the
            ' method. The label column is always named 'Objetivos de Aprendizaje'. Here it is
            ' "(skill)objective", with no space after the closing parenthesis. The IdHabilidad and
            ' Habilidad columns come before Logro, and rows are ordered by skill, then objective.
            If tipo = "Libre" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", CONCAT('(',E.Nombre,')',ESH.Nombre) AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad, E.Nombre AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & " ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, ESH.Nombre"
            Else
                ' Curr, Test, Diag and PME share the Libre OAH shape with the five-option filter.
                If tipo = "Curr" Or tipo = "Test" Or tipo = "Diag" Or tipo = "PME" Then
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", CONCAT('(',E.Nombre,')',ESH.Nombre) AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad, E.Nombre AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & " ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, ESH.Nombre"
                Else
                    If tipo = "TP" Then
                        ' For TP, the objectives are evaluation criteria from
                        ' TP_CriteriosEvaluación, and the 'Habilidad' column comes from
                        ' TP_AprendizajeEsperado.Clave. The first two data columns are TP_IDCE and
                        ' IDTP_AE.
                        cmd.CommandText = "SELECT ESH.TP_IDCE, ESH.Clave AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IDTP_AE, E.Clave AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_CriteriosEvaluación ESH ON D.IDTP_CE = ESH.TP_IDCE INNER JOIN TP_AprendizajeEsperado E ON D.IDTP_AE = E.TP_IDAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.TP_IDCE > 1 GROUP BY ESH.TP_IDCE, ESH.Clave, D.IDTP_AE, E.Clave ORDER BY Habilidad, ESH.Clave"
                    Else
                        If tipo = "PTU" Then
                            ' The PTU objective label is the bare name without a skill prefix, and
                            ' the skill comes from HabilidadesPTU keyed on IdHabilidades.
                            cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad , E.Nombre AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "PTU ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN HabilidadesPTU E ON D.IdHabilidad = E.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, 'Objetivos de Aprendizaje' "
                        Else
                            If tipo = "Universitario" Then
                                ' This is the same as PTU, over OAHUniversitario and
                                ' HabilidadesUniversitario.
                                cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad , E.Nombre AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & "Universitario ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN HabilidadesUniversitario E ON D.IdHabilidad = E.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, 'Objetivos de Aprendizaje' "
                            Else
                                ' Both labels are built by concatenation here. The objective is
                                ' "(skill)objective" and the skill is "(subject) skill", reached
                                ' through RelHabsOAH, HabsEnRel and RelAsigGrad. RA.IdRel in GROUP
                                ' BY gives one row per relation.
                                cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", CONCAT('(',E.Nombre,')',ESH.Nombre) AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad , CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Habilidad', '' AS 'Logro' FROM Respuestas" & tipo & " R INNER JOIN EjesHabs" & tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN " & tiporep & " ESH ON D.Id" & tiporep & " = ESH.Id" & tiporep & " INNER JOIN RelHabsOAH ES ON ESH.Id" & tiporep & " = ES.Id" & tiporep & " INNER JOIN HabsEnRel ER ON ES.IdHabilidad = ER.IdHabilidad INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel, D.IdHabilidad, E.Nombre ORDER BY Habilidad, 'Objetivos de Aprendizaje' "
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' The shared command keeps parameters from earlier calls, so they are cleared before
        ' @prueba is added again; otherwise the previous call's @prueba would remain alongside the
        ' new one.
        cmd.Parameters.Clear()
        ' Every query reads @prueba at least once, and the generic Habilidad query reads it twice,
        ' in the outer filter and in the subquery; one parameter serves both.
        cmd.Parameters.AddWithValue("@prueba", id)
        ' The shared adapter is pointed at the shared command every time, so whichever call ran
        ' last decides what it fills.
        da.SelectCommand = cmd
        Try
            ' Fill opens the connection itself when it is closed and closes it again afterwards,
            ' so no explicit Open or Close is needed here.
            da.Fill(dt)
        Catch ex As Exception
            ' ErrorToString gives the message of the error caught here. The early return skips the
            ' default view sort below, so callers get the table as it stood when Fill stopped.
            MsgBox("B Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            Return dt
        End Try
        ' The sort applies only to dt.DefaultView; the rows in dt keep the query's order, and only
        ' consumers of the default view see this ordering. Each key is the label alias the
        ' matching branch gives its category column, for example "Eje" for every Eje query,
        ' including TP, where Clave is aliased as 'Eje'.
        If tiporep = "Habilidad" Then
            dt.DefaultView.Sort = "Habilidad ASC"
        ElseIf tiporep = "OAE" Then
            dt.DefaultView.Sort = "OAE ASC"
        ElseIf tiporep = "Indicador" Then
            dt.DefaultView.Sort = "Indicador ASC"
        ElseIf tiporep = "Area" Then
            dt.DefaultView.Sort = "Area ASC"
        ElseIf tiporep = "Eje" Then
            dt.DefaultView.Sort = "Eje ASC"
        Else
            ' OAH lands here, and so does any other tiporep. Both the Habilidad and the 'Objetivos
            ' de Aprendizaje' columns must exist in the table for this sort to apply.
            dt.DefaultView.Sort = "Habilidad ASC, Objetivos de Aprendizaje ASC"
        End If
        ' On success the returned table holds one row per category, with all B, M, O and PB values
        ' and percentages at zero and Logro empty.
        Return dt
    End Function
End Class
