' Builds, for one test, a table that lists each category of a given kind (skill, objective,
' indicator, area or axis) with the number of its questions and a set of zero-valued result
' columns. The category kind, tiporep, decides the grouping table and the label column; the test's
' Tipo decides which tables and databases the SQL reads and how many answer options count.
' repGenESHInitAlcalde writes one SQL text onto the class's shared command and binds @prueba. It
' then fills a new DataTable through the shared adapter and sets a default-view sort on the label
' column. When the query fails, the user sees a message box and the table comes back unsorted.
Imports MySqlBackup
Imports System.Globalization.CultureInfo
Imports System.Windows.Forms.DataVisualization.Charting
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient


Partial Public Class ConexionDB

    ''' <summary>
    ''' tiporep selects the category. For Habilidad, OAE, Indicador, Area and Eje, that name also
    ''' becomes the label column's name, while OAH labels its rows 'Objetivos de Aprendizaje'.
    ''' pruebaselect supplies Tipo, which picks the query form and the table suffix, plus Id,
    ''' IDInstitucional, IdDBLocal and IdDBInstitucional. Every query returns the category id, its
    ''' label, a question count, the same zero B/M/O/PB count and percentage columns, and an empty
    ''' Logro.
    ''' </summary>
    Public Shared Function repGenESHInitAlcalde(ByVal tiporep As String, ByVal pruebaselect As Estructuras.Prueba) As DataTable
        Dim dts As New DataTable
        ' The shared connection and command are reconfigured on every call. Unqualified table
        ' names below resolve in the catalog this connection string names, while names qualified
        ' with lectorop_db plus a number reach other databases on the same server.
        cn.ConnectionString = "Data Source=db.example;Initial Catalog=lectorop_db42;User Id=dbuser;Password=YOUR_DB_PASSWORD;"
        cmd.Connection = cn
        ' 999999 seconds is over eleven days, so long report queries are not cut off by the
        ' provider's default command timeout.
        cmd.CommandTimeout = 999999
        ' The grouping table is built from tiporep: Habilidad plus "es" gives Habilidades, and
        ' Area and Eje take "s" (Areas, Ejes). OAE and OAH use the name unchanged, and Indicador
        ' reads IndicadoresEvaluacion while still joining on IdIndicador.
        If tiporep = "Habilidad" Then
            If pruebaselect.Tipo = "Libre" Then
                ' Each row pairs a form-1 Respuestas row with the EjesHabs row of the same test
                ' and question. For Libre, a row qualifies when any of the eight option columns A
                ' to H is nonzero. COUNT(D.Pregunta) counts these pairs per skill: a skill mapped
                ' to questions 3 and 5, each with one qualifying form-1 row, gets 2.
                ' ESH.IdHabilidad > 1 drops ids of 1 and below.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                    "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                    "ON R.IdPrueba = D.IdPrueba " & _
                                    "INNER JOIN " & tiporep & "es ESH " & _
                                    "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                    "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                    "AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
            Else
                ' For skills, Curr, Diag and Test all take the cross-database form, whereas for
                ' Area and Eje, Diag and Test read the default catalog.
                If pruebaselect.Tipo = "Curr" Or pruebaselect.Tipo = "Diag" Or pruebaselect.Tipo = "Test" Then
                    ' Responses come from lectorop_db plus IdDBLocal (IdDBLocal 7 gives
                    ' lectorop_db7), and mappings and skill names come from lectorop_db plus
                    ' IdDBInstitucional. The same test is Id in the local database and
                    ' IDInstitucional in the institutional one. R and D are therefore matched in
                    ' WHERE by question number and both ids, and only options A to E are summed.
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                    "FROM lectorop_db" & pruebaselect.IdDBLocal & ".Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & "." & tiporep & "es ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND R.IdPrueba= " & pruebaselect.Id & " " & _
                                        "AND D.IdPrueba = " & pruebaselect.IDInstitucional & " " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre ORDER BY ESH.Nombre"
                Else
                    ' Any other Tipo, such as SIMCE, reaches this form. Joining through HabsEnRel,
                    ' RelAsigGrad and Asignaturas labels each skill with its subject, so subject X
                    ' and skill Y give "(X) Y". Grouping by RA.IdRel yields one row per skill per
                    ' relation, and DISTINCT then merges rows equal in every selected column.
                    ' ORDER BY the tiporep alias sorts by the prefixed label, hence by subject
                    ' first.
                    cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", CONCAT('(',A.Nombre,') ',ESH.Nombre) AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                    "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "ON R.IdPrueba = D.IdPrueba " & _
                                        "INNER JOIN " & tiporep & "es ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                        "INNER JOIN HabsEnRel HR " & _
                                        "ON ESH.Id" & tiporep & " = HR.Id" & tiporep & " " & _
                                        "INNER JOIN RelAsigGrad RA " & _
                                        "ON HR.IdRel = RA.IdRel " & _
                                        "INNER JOIN Asignaturas A " & _
                                        "ON RA.IdAsignatura = A.IdAsignatura " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                        "AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel " & _
                                    "ORDER BY " & tiporep

                End If

            End If
        ElseIf tiporep = "OAE" Then
            ' OAE and Indicador rows are produced for Curr and SIMCE tests, both in the
            ' cross-database form keyed by IdDBLocal and IdDBInstitucional, with R matched by Id
            ' and D by IDInstitucional.
            If pruebaselect.Tipo = "Curr" Or pruebaselect.Tipo = "SIMCE" Then
                ' The OAE table name is used as is, and the label column is named OAE, which the
                ' default-view sort after filling relies on.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                "FROM lectorop_db" & pruebaselect.IdDBLocal & ".Respuestas" & pruebaselect.Tipo & " R " & _
                                    "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesHabs" & pruebaselect.Tipo & " D " & _
                                    "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & "." & tiporep & " ESH " & _
                                    "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                    "AND R.IdPrueba= " & pruebaselect.Id & " " & _
                                    "AND D.IdPrueba = " & pruebaselect.IDInstitucional & " " & _
                                    "AND R.Forma = '1' " & _
                                    "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre " & _
                                "ORDER BY ESH.Nombre"
            End If
        ElseIf tiporep = "Indicador" Then
            If pruebaselect.Tipo = "Curr" Or pruebaselect.Tipo = "SIMCE" Then
                ' Labels come from IndicadoresEvaluacion, joined on IdIndicador; the label column
                ' is named Indicador to match the sort applied after filling.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                "FROM lectorop_db" & pruebaselect.IdDBLocal & ".Respuestas" & pruebaselect.Tipo & " R " & _
                                    "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesHabs" & pruebaselect.Tipo & " D " & _
                                    "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".IndicadoresEvaluacion ESH " & _
                                    "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                    "AND R.IdPrueba=" & pruebaselect.Id & " " & _
                                    "AND D.IdPrueba = " & pruebaselect.IDInstitucional & " " & _
                                    "AND R.Forma = '1' " & _
                                    "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre " & _
                                "ORDER BY ESH.Nombre"
            End If
        ElseIf tiporep = "Area" Then
            ' Area queries take the test id through the @prueba parameter, bound after the text is
            ' chosen, instead of concatenating it into the SQL.
            If pruebaselect.Tipo = "Libre" Then
                ' Besides the area, each row carries D.IdEje and an 'Eje' column that puts the
                ' axis name in parentheses before the area name, so axis X and area Y give "(X)
                ' Y". Grouping also by IdEje splits an area found under two axes into two rows,
                ' and ORDER BY Eje lists areas grouped by axis. Libre sums eight option columns.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje, CONCAT('(' ,E.Nombre, ') ' ,  ESH.Nombre )AS 'Eje', '' AS 'Logro' " & _
                                "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                "ON R.IdPrueba = D.IdPrueba " & _
                                "INNER JOIN " & tiporep & "s ESH " & _
                                "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                "INNER JOIN Ejes E " & _
                                "ON D.IdEje = E.IdEje " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                "AND D.IdPrueba = @prueba " & _
                                "AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre " & _
                                "ORDER BY Eje, ESH.Nombre"
            Else
                ' For areas, Diag and Test read the default catalog with the Libre layout, but a
                ' question qualifies only through options A to E.
                If pruebaselect.Tipo = "Diag" Or pruebaselect.Tipo = "Test" Then
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                        "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', " & _
                                        "CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                        "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje, CONCAT('(' ,E.Nombre, ') ' ,  ESH.Nombre )AS 'Eje', '' AS 'Logro' " & _
                                        "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                            "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                            "ON R.IdPrueba = D.IdPrueba " & _
                                            "INNER JOIN " & tiporep & "s ESH " & _
                                            "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                            "INNER JOIN Ejes E " & _
                                            "ON D.IdEje = E.IdEje " & _
                                        "WHERE R.Pregunta = D.Pregunta " & _
                                            "AND D.IdPrueba = @prueba " & _
                                            "AND R.Forma = '1' " & _
                                            "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                        "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdEje, E.Nombre " & _
                                        "ORDER BY Eje, ESH.Nombre"
                Else
                    ' Other types reach the area through RelEjesAreas, EjesEnRel, RelAsigGrad and
                    ' Asignaturas and also group by subject and relation, though the subject name
                    ' is not selected. One area under one axis can therefore form several groups,
                    ' one per relation. DISTINCT collapses those with equal counts: two relations
                    ' giving 4 and 4 yield one row, while 4 and 6 yield two. Rows are ordered by
                    ' Eje, then by the Area label.
                    cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                        "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS  'M', " & _
                                        "CAST('0' AS DECIMAL(4,2)) AS  'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                        "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdEje ,CONCAT('(' ,E.Nombre, ') ' ,  ESH.Nombre )AS 'Eje', '' AS 'Logro' " & _
                                        "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                            "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                            "ON R.IdPrueba = D.IdPrueba " & _
                                            "INNER JOIN " & tiporep & "s ESH " & _
                                            "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                            "INNER JOIN RelEjesAreas ES " & _
                                            "ON ESH.Id" & tiporep & " = ES.Id" & tiporep & " " & _
                                            "INNER JOIN EjesEnRel ER " & _
                                            "ON ES.IdEje = ER.IdEje " & _
                                            "INNER JOIN Ejes E " & _
                                            "ON D.IdEje = E.IdEje " & _
                                            "INNER JOIN RelAsigGrad RA " & _
                                            "ON ER.IdRel = RA.IdRel " & _
                                            "INNER JOIN Asignaturas A " & _
                                            "ON RA.IdAsignatura = A.IdAsignatura " & _
                                        "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = @prueba " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                        "GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel, D.IdEje, E.Nombre " & _
                                        "ORDER BY Eje , Area "
                End If

            End If
        ElseIf tiporep = "Eje" Then
            ' Libre axis counts use the default catalog and eight options; the label column is
            ' named Eje, which the final sort uses.
            If pruebaselect.Tipo = "Libre" Then
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                    "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                    "ON R.IdPrueba = D.IdPrueba " & _
                                    "INNER JOIN " & tiporep & "s ESH " & _
                                    "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                    "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                    "AND R.Forma = '1' " & _
                                    "AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre " & _
                                "ORDER BY ESH.Nombre"
            Else
                ' Diag and Test axes read the default catalog with five options, while every other
                ' non-Libre type, Curr included, takes the cross-database form below.
                If pruebaselect.Tipo = "Diag" Or pruebaselect.Tipo = "Test" Then
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                    "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "ON R.IdPrueba = D.IdPrueba " & _
                                        "INNER JOIN " & tiporep & "s ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre " & _
                                    "ORDER BY ESH.Nombre"
                Else
                    ' Axis labels get the subject prefix through EjesEnRel, RelAsigGrad and
                    ' Asignaturas in the institutional database, with one group per axis, subject
                    ' and relation. DISTINCT merges groups equal in all selected columns, and
                    ' ORDER BY Eje sorts by the prefixed label. D.IdPrueba uses IDInstitucional
                    ' and R.IdPrueba uses Id, as in the other cross-database queries.
                    cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", CONCAT('(', A.Nombre,') ',ESH.Nombre) AS '" & tiporep & "', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', '' AS 'Logro' " & _
                                    "FROM lectorop_db" & pruebaselect.IdDBLocal & ".Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & "." & tiporep & "s ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesEnRel ER " & _
                                        "ON ESH.Id" & tiporep & " = ER.Id" & tiporep & " " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".RelAsigGrad RA " & _
                                        "ON ER.IdRel = RA.IdRel " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".Asignaturas A " & _
                                        "ON RA.IdAsignatura = A.IdAsignatura " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = " & pruebaselect.IDInstitucional & " " & _
                                        "AND R.IdPrueba = " & pruebaselect.Id & " " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel " & _
                                    "ORDER BY " & tiporep
                End If
            End If
        ElseIf tiporep = "OAH" Then
            ' OAH rows are labelled 'Objetivos de Aprendizaje' and also carry D.IdHabilidad with a
            ' Habilidad name, so an objective appears once for each skill it is mapped with in
            ' EjesHabs.
            If pruebaselect.Tipo = "Libre" Then
                ' Grouping by objective and D.IdHabilidad means an objective mapped to two skills
                ' gives two rows, each counting only its own questions. ORDER BY Habilidad lists
                ' objectives under their skill, and Libre sums options A to H.
                cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad, E.Nombre AS 'Habilidad', '' AS 'Logro' " & _
                                "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                    "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                    "ON R.IdPrueba = D.IdPrueba " & _
                                    "INNER JOIN " & tiporep & " ESH " & _
                                    "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                    "INNER JOIN Habilidades E " & _
                                    "ON D.IdHabilidad = E.IdHabilidad " & _
                                "WHERE R.Pregunta = D.Pregunta " & _
                                    "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                    "AND R.Forma = '1' " & _
                                    "AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre " & _
                                "ORDER BY Habilidad, ESH.Nombre"
            Else
                ' These types read OAH from the default database with unqualified names. Curr
                ' goes to the branch below, which qualifies every table by IdDBLocal and
                ' IdDBInstitucional, as the Habilidad Curr branch does.
                If pruebaselect.Tipo = "Test" Or pruebaselect.Tipo = "Diag" Then
                    ' Same layout and grouping as the Libre query, but a question qualifies only
                    ' when one of options A to E is nonzero.
                    cmd.CommandText = "SELECT ESH.Id" & tiporep & ", ESH.Nombre AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad, E.Nombre AS 'Habilidad', '' AS 'Logro' " & _
                                    "FROM Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "ON R.IdPrueba = D.IdPrueba " & _
                                        "INNER JOIN " & tiporep & " ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                        "INNER JOIN Habilidades E " & _
                                        "ON D.IdHabilidad = E.IdHabilidad " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = " & pruebaselect.Id & " " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", ESH.Nombre, D.IdHabilidad, E.Nombre" & _
                                    " ORDER BY Habilidad, ESH.Nombre"
                Else
                    ' Here the Habilidad column is prefixed with the subject, reached through
                    ' RelHabsOAH, HabsEnRel, RelAsigGrad and Asignaturas, all in the institutional
                    ' database. Groups also split by subject and relation, and DISTINCT merges
                    ' those identical in the selected columns. The default-view sort set after
                    ' filling orders by Habilidad, then by the objective.
                    cmd.CommandText = "SELECT DISTINCT ESH.Id" & tiporep & ", ESH.Nombre AS 'Objetivos de Aprendizaje', COUNT(D.Pregunta) AS 'N° Preguntas', " & _
                                    "CAST('0' AS SIGNED) AS 'B', CAST('0' AS DECIMAL(4,2)) AS 'B (%)', CAST('0' AS SIGNED) AS 'M', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'M (%)', CAST('0' AS SIGNED) AS 'O', " & _
                                    "CAST('0' AS DECIMAL(4,2)) AS 'O (%)', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS DECIMAL(4,2)) AS 'PB (%)', D.IdHabilidad , CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Habilidad', '' AS 'Logro' " & _
                                    "FROM lectorop_db" & pruebaselect.IdDBLocal & ".Respuestas" & pruebaselect.Tipo & " R " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".EjesHabs" & pruebaselect.Tipo & " D " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & "." & tiporep & " ESH " & _
                                        "ON D.Id" & tiporep & " = ESH.Id" & tiporep & " " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".RelHabsOAH ES " & _
                                        "ON ESH.Id" & tiporep & " = ES.Id" & tiporep & " " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".HabsEnRel ER " & _
                                        "ON ES.IdHabilidad = ER.IdHabilidad " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".Habilidades E " & _
                                        "ON D.IdHabilidad = E.IdHabilidad " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".RelAsigGrad RA " & _
                                        "ON ER.IdRel = RA.IdRel " & _
                                        "INNER JOIN lectorop_db" & pruebaselect.IdDBInstitucional & ".Asignaturas A " & _
                                        "ON RA.IdAsignatura = A.IdAsignatura " & _
                                    "WHERE R.Pregunta = D.Pregunta " & _
                                        "AND D.IdPrueba = " & pruebaselect.IDInstitucional & " " & _
                                        "AND R.IdPrueba = " & pruebaselect.Id & " " & _
                                        "AND R.Forma = '1' " & _
                                        "AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.Id" & tiporep & " > 1 " & _
                                    "GROUP BY ESH.Id" & tiporep & ", A.Nombre, ESH.Nombre, RA.IdRel, D.IdHabilidad, E.Nombre " & _
                                    "ORDER BY Habilidad, 'Objetivos de Aprendizaje' "

                End If
            End If

        End If
        ' Clearing first removes parameters left on the shared command by an earlier call, so only
        ' this call's @prueba is bound.
        cmd.Parameters.Clear()
        ' @prueba takes pruebaselect.Id, the value the Area queries compare with D.IdPrueba.
        cmd.Parameters.AddWithValue("@prueba", pruebaselect.Id)
        da.SelectCommand = cmd
        Try
            ' Fill opens the connection if it is closed and closes it again afterwards. It builds
            ' the columns from the query's aliases, so names such as 'N° Preguntas' and 'B (%)'
            ' become the DataTable's column names.
            da.Fill(dts)
        Catch ex As Exception
            ' Any failure in connecting, in the SQL text or from a timeout is shown in a critical
            ' message box with the current error's text instead of being thrown. The table is
            ' returned without the sort, empty or holding whatever Fill had loaded.
            MsgBox("A Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Return dts
        End Try
        ' The sort applies to DefaultView only. The table's rows keep query order, and code or
        ' bindings that read DefaultView see them ordered by the label column named after tiporep.
        If tiporep = "Habilidad" Then
            dts.DefaultView.Sort = "Habilidad ASC"
        ElseIf tiporep = "OAE" Then
            dts.DefaultView.Sort = "OAE ASC"
        ElseIf tiporep = "Indicador" Then
            dts.DefaultView.Sort = "Indicador ASC"
        ElseIf tiporep = "Area" Then
            dts.DefaultView.Sort = "Area ASC"
        ElseIf tiporep = "Eje" Then
            dts.DefaultView.Sort = "Eje ASC"
        Else
            ' Reached by OAH and by any other tiporep. For OAH, the columns Habilidad and
            ' 'Objetivos de Aprendizaje' give a sort by skill, then by objective.
            dts.DefaultView.Sort = "Habilidad ASC, Objetivos de Aprendizaje ASC"
        End If

        ' The table is returned with the query's zero B, M, O and PB values and its empty Logro;
        ' nothing in this method computes them.
        Return dts
    End Function

End Class
