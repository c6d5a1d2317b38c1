' Builds the table behind the student-results list for one test. Four MySQL queries fetch the
' test's axes (or OAE), their areas or indicators, its skills, and the OAH under each skill, and
' the code flattens them into one DataTable. Tipo picks the query variant and is also spliced into
' the Respuestas and EjesHabs table names, so it is checked against a word-only pattern first. All
' four queries share the cn, cmd and da objects and reuse one @prueba parameter, so they run
' strictly one after another. Counts and Rendimiento come back as zero placeholders, and rows come
' out as Total, then an axes block with each axis followed by its children, then a skills block
' with each skill followed by its OAH.
Imports MySql.Data.MySqlClient
Imports System.Management
Imports Estructuras
Imports System.Windows.Forms.DataVisualization
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Text.RegularExpressions

Partial Public Class ConexionDB
    ''' <summary>
    ''' Returns a five-slot array. Slot 0 is the flattened DataTable, and slots 1 to 4 are Booleans
    ''' that are True when the axes, axis-children, skills and OAH queries returned no rows. On a
    ''' rejected Tipo or any query failure the array comes back early, holding a DataTable with no
    ''' columns and four False flags, so a column-less slot 0 marks an early return.
    ''' </summary>
    Public Shared Function repAlumInit(ByVal rutacn As String, ByVal prueba As Prueba) As Object()
        ' Every query uses IDInstitucional when it is non-zero and Id otherwise. For example,
        ' IDInstitucional = 0 with Id = 57 gives 57, while IDInstitucional = 310 wins over any Id.
        Dim id As Integer = 0
        If prueba.IDInstitucional = 0 Then
            id = prueba.Id
        Else
            id = prueba.IDInstitucional
        End If
        ' dt holds the top-level axes (OAE for Curr and SIMCE), dtHab their areas or indicators,
        ' dtE the skills (expected learnings for TP), and dtR the OAH under each skill.
        Dim dt As New DataTable
        Dim dtHab As New DataTable
        Dim dtE As New DataTable
        Dim dtR As New DataTable
        'Columnas basicas
        Dim datos() As Object = {New DataTable, False, False, False, False}
        'Conexion a DB
        cn.ConnectionString = prueba.obtenerRuta(rutacn)
        ' cn and cmd are not local to this method, so the connection string and command set here
        ' stay on them after the method returns. The connection string comes from the test's
        ' obtenerRuta given rutacn.
        cmd.Connection = cn
        ' CommandTimeout is in seconds, so this lets each of the four queries run for about eleven
        ' and a half days before the provider gives up.
        cmd.CommandTimeout = 999999
        ' Tipo is concatenated into table names such as RespuestasCurr and EjesHabsCurr instead of
        ' being passed as a parameter, so only letters, digits and underscores are accepted.
        ' "Curr" passes, while "Curr x" returns datos untouched. A Nothing Tipo skips the check.
        If prueba.Tipo IsNot Nothing AndAlso Not Regex.IsMatch(prueba.Tipo, "^\w+$") Then Return datos

        'Ejecución parametrizada. Sólo se necesita modificar la tabla donde se hará la consulta, lo que se obtiene a través del tipo de prueba que se pasa por parámetro.
        'Generación del ListView de datos. Se generan los elementos que se mostrarán en la consulta de resultados de alumnos
        With cmd
            ' Parameters are cleared only here. The @prueba value added next serves all four
            ' queries, which only swap CommandText, so a parameter added in a later block would
            ' stack onto this collection.
            .Parameters.Clear()
            .Parameters.AddWithValue("@prueba", id)
            ' Skills query for dtE. Every variant returns Id, the name as Habilidad, zero
            ' placeholders B, M, O, PB, Color and Rendimiento, and usually an empty Nivel, in that
            ' order. The copy loops below read these by position. Rows are limited to form '1', to
            ' questions whose answer columns sum above zero, and to ids greater than 1. Libre sums
            ' eight answer columns A to H, while the other types sum five.
            If prueba.Tipo = "Libre" Then
                .CommandText = "SELECT ESH.IdHabilidad, ESH.Nombre AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color' , CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Habilidades ESH ON D.IdHabilidad = ESH.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.IdHabilidad > 1 GROUP BY ESH.IdHabilidad, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "PME" Then
                ' Curr, Diag and PME share one query text; only the table suffix taken from Tipo
                ' differs.
                .CommandText = "SELECT ESH.IdHabilidad, ESH.Nombre AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Habilidades ESH ON D.IdHabilidad = ESH.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidad > 1 GROUP BY ESH.IdHabilidad, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "TP" Then
                ' TP draws from TP_AprendizajeEsperado keyed by TP_IDAE. Its Clave, not a name, is
                ' aliased to Habilidad so the later Habilidad sort still finds the column.
                .CommandText = "SELECT ESH.TP_IDAE, ESH.Clave AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_AprendizajeEsperado ESH ON D.IDTP_AE = ESH.TP_IDAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.TP_IDAE > 1 GROUP BY ESH.TP_IDAE, ESH.Clave ORDER BY ESH.Clave"
            ElseIf prueba.Tipo = "SIMCE" Then
                ' SIMCE reaches skills through HabsEnRel, RelAsigGrad and Asignaturas, so only
                ' skills tied to a subject relation appear. No subject column is selected, so
                ' DISTINCT folds the per-relation groups back into one row per skill.
                .CommandText = "SELECT DISTINCT ESH.IdHabilidad, ESH.Nombre AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' " &
                    " FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Habilidades ESH ON D.IdHabilidad = ESH.IdHabilidad INNER JOIN HabsEnRel HR ON ESH.IdHabilidad = HR.IdHabilidad INNER JOIN RelAsigGrad RA ON HR.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura " &
                    " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidad > 1 GROUP BY ESH.IdHabilidad, A.Nombre, ESH.Nombre, RA.IdRel ORDER BY 'Habilidad'"
            ElseIf prueba.Tipo = "PTU" Then
                ' PTU reads its own skill table. Its key IdHabilidades is renamed IdHabilidad so
                ' the result lines up with the other variants.
                .CommandText = "SELECT DISTINCT ESH.IdHabilidades as IdHabilidad, ESH.Nombre AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' " &
                    " FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN HabilidadesPTU ESH ON D.IdHabilidad = ESH.IdHabilidades" &
                    " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidades > 1 GROUP BY ESH.IdHabilidades, ESH.Nombre ORDER BY 'Habilidad'"
            ElseIf prueba.Tipo = "Universitario" Then
                ' Universitario mirrors PTU against its own skill table and key rename.
                .CommandText = "SELECT DISTINCT ESH.IdHabilidades as IdHabilidad, ESH.Nombre AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' " &
                    " FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN HabilidadesUniversitario ESH ON D.IdHabilidad = ESH.IdHabilidades" &
                    " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidades > 1 GROUP BY ESH.IdHabilidades, ESH.Nombre ORDER BY 'Habilidad'"
            Else
                ' Any other Tipo prefixes each skill with its subject, as "(subject) skill". This
                ' variant returns no Nivel column.
                .CommandText = "SELECT DISTINCT ESH.IdHabilidad, CONCAT('(',A.Nombre,') ',ESH.Nombre) AS 'Habilidad', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Habilidades ESH ON D.IdHabilidad = ESH.IdHabilidad INNER JOIN HabsEnRel HR ON ESH.IdHabilidad = HR.IdHabilidad INNER JOIN RelAsigGrad RA ON HR.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdHabilidad > 1 GROUP BY ESH.IdHabilidad, A.Nombre, ESH.Nombre, RA.IdRel ORDER BY 'Habilidad'"
            End If
        End With
        ' The adapter runs cmd as it stands now. Fill opens and closes cn on its own when it finds
        ' it closed, so no explicit Open is needed for the adapter queries.
        da.SelectCommand = cmd
        Try
            da.Fill(dtE)
        Catch ex As Exception
            ' The leading letter (C, D, E or F) tells which of the four queries failed, and
            ' ErrorToString supplies the current error's message. Returning here leaves datos with
            ' its column-less table and all flags False.
            MsgBox("C Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return datos
        End Try
        With cmd
            ' Axes query for dt. Curr and SIMCE list OAE under an OAE column, TP lists TP_OA keys
            ' under the Eje name, and the rest list Ejes. The sorts and header labels later branch
            ' on the same Tipo values, so a new Tipo needs matching changes there.
            If prueba.Tipo = "Libre" Then
                .CommandText = "SELECT ESH.IdEje, ESH.Nombre AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Ejes ESH ON D.IdEje = ESH.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.IdEje > 1 GROUP BY ESH.IdEje, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "Curr" Then
                .CommandText = "SELECT ESH.IdOAE, ESH.Nombre AS 'OAE', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAE ESH ON D.IdOAE = ESH.IdOAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAE > 1 GROUP BY ESH.IdOAE, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "Diag" Or prueba.Tipo = "PME" Then
                .CommandText = "SELECT ESH.IdEje, ESH.Nombre AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Ejes ESH ON D.IdEje = ESH.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdEje > 1 GROUP BY ESH.IdEje, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "TP" Then
                .CommandText = "SELECT ESH.IDTP_OA, ESH.Clave AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_OA ESH ON D.IDTP_OA = ESH.IDTP_OA WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IDTP_OA > 1 GROUP BY ESH.IDTP_OA, ESH.Clave ORDER BY ESH.Clave"
            ElseIf prueba.Tipo = "SIMCE" Then
                .CommandText = "SELECT DISTINCT ESH.IdOAE,ESH.Nombre AS 'OAE', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAE ESH ON D.IdOAE = ESH.IdOAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAE > 1 GROUP BY ESH.IdOAE, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "PTU" Then
                ' PTU returns no Nivel column here, which is why the copy loop skips column 8 for
                ' PTU.
                .CommandText = "SELECT DISTINCT ESH.IdEjes as IdEje, ESH.Nombre AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN EjesPTU ESH ON D.IdEje = ESH.IdEjes WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdEjes > 1 GROUP BY ESH.IdEjes, ESH.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "Universitario" Then
                .CommandText = "SELECT DISTINCT ESH.IdEjes as IdEje, ESH.Nombre AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' " &
                    " FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN EjesUniversitario ESH ON D.IdEje = ESH.IdEjes" &
                    " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdEjes > 1 GROUP BY ESH.IdEjes, ESH.Nombre ORDER BY ESH.Nombre"
            Else
                ' The default variant prefixes each axis with its subject name, like its skills
                ' counterpart, and returns no Nivel.
                .CommandText = "SELECT DISTINCT ESH.IdEje, CONCAT('(',A.Nombre,') ',ESH.Nombre) AS 'Eje', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', CAST('0' AS SIGNED) AS 'Color', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Ejes ESH ON D.IdEje = ESH.IdEje INNER JOIN EjesEnRel ER ON ESH.IdEje = ER.IdEje INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdEje > 1 GROUP BY ESH.IdEje, A.Nombre, ESH.Nombre, RA.IdRel ORDER BY 'Eje'"
            End If
        End With
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("D Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return datos
        End Try
        With cmd
            If prueba.Tipo = "TP" Then
                ' Children query for dtHab. Besides the usual columns, column 6 holds the parent's
                ' id (IdEje or IdOAE) and column 7 the parent's name, which pushes Rendimiento to
                ' column 8 and Nivel to 9. The first loop matches column 6 against the parent id.
                ' The TP text is never executed, because the fill below skips TP.
                .CommandText = "SELECT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, E.Nombre AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Areas ESH ON D.IdArea = ESH.IdArea INNER JOIN Ejes E ON D.IdEje = E.IdEje WHERE 1=2 GROUP BY ESH.IdArea, ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            ElseIf prueba.Tipo = "Libre" Then
                .CommandText = "SELECT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, E.Nombre AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Areas ESH ON D.IdArea = ESH.IdArea INNER JOIN Ejes E ON D.IdEje = E.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.IdArea > 1 GROUP BY ESH.IdArea, ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            ElseIf prueba.Tipo = "Curr" Then
                ' Curr and SIMCE use evaluation indicators grouped under OAE, matching the OAE
                ' rows they put in dt.
                .CommandText = "SELECT ESH.IdIndicador, ESH.Nombre AS 'Indicador', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdOAE, E.Nombre AS 'OAE', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN IndicadoresEvaluacion ESH ON D.IdIndicador = ESH.IdIndicador INNER JOIN OAE E ON D.IdOAE = E.IdOAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdIndicador > 1 GROUP BY ESH.IdIndicador, ESH.Nombre, D.IdOAE, E.Nombre ORDER BY OAE, ESH.Nombre"
            ElseIf prueba.Tipo = "Diag" Or prueba.Tipo = "PME" Then
                .CommandText = "SELECT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, E.Nombre AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Areas ESH ON D.IdArea = ESH.IdArea INNER JOIN Ejes E ON D.IdEje = E.IdEje WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdArea > 1 GROUP BY ESH.IdArea, ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            ElseIf prueba.Tipo = "SIMCE" Then
                .CommandText = "SELECT DISTINCT ESH.IdIndicador, ESH.Nombre AS 'Indicador', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdOAE, E.Nombre AS 'OAE', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN IndicadoresEvaluacion ESH ON D.IdIndicador = ESH.IdIndicador INNER JOIN OAE E ON D.IdOAE = E.IdOAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdIndicador > 1 GROUP BY ESH.IdIndicador, ESH.Nombre, D.IdOAE, E.Nombre ORDER BY OAE, ESH.Nombre"
            ElseIf prueba.Tipo = "PTU" Then
                .CommandText = "SELECT DISTINCT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, E.Nombre AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN AreasPTU ESH ON D.IdArea = ESH.IdArea INNER JOIN EjesPTU E ON D.IdEje = E.IdEjes WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdArea > 1 GROUP BY ESH.IdArea, ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            ElseIf prueba.Tipo = "Universitario" Then
                .CommandText = "SELECT DISTINCT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, E.Nombre AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' " &
                    " FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN AreasUniversitario ESH ON D.IdArea = ESH.IdArea INNER JOIN EjesUniversitario E ON D.IdEje = E.IdEjes" &
                    " WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdArea > 1 GROUP BY ESH.IdArea, ESH.Nombre, D.IdEje, E.Nombre ORDER BY Eje, ESH.Nombre"
            Else
                ' The default variant reaches the subject through RelEjesAreas, EjesEnRel and
                ' RelAsigGrad, and, like the other default-branch queries, returns no Nivel.
                .CommandText = "SELECT DISTINCT ESH.IdArea, ESH.Nombre AS 'Area', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdEje, CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Eje', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN Areas ESH ON D.IdArea = ESH.IdArea INNER JOIN RelEjesAreas ES ON ESH.IdArea = ES.IdArea INNER JOIN EjesEnRel ER ON ES.IdEje = ER.IdEje INNER JOIN Ejes E ON D.IdEje = E.IdEje INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdArea > 1 GROUP BY ESH.IdArea, A.Nombre, ESH.Nombre, RA.IdRel, D.IdEje, E.Nombre ORDER BY D.IdEje"
            End If
        End With
        da.SelectCommand = cmd
        Try
            ' For TP, dtHab is not filled, so it keeps no columns and no rows. datos(2) then ends
            ' up True.
            If prueba.Tipo <> "TP" Then da.Fill(dtHab)
        Catch ex As Exception
            MsgBox("E Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            Return datos
        End Try
        'Carga la consulta para las HA
        With cmd
            If prueba.Tipo = "TP" Then
                ' OAH query for dtR. Column 6 is the parent skill id and column 7 the parent's
                ' name under Habilidad; the second loop uses these to attach each OAH to its
                ' skill. For TP the children are evaluation criteria under expected learnings.
                .CommandText = "SELECT ESH.TP_IDCE, ESH.Clave AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IDTP_AE, E.Clave AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN TP_CriteriosEvaluación ESH ON D.IDTP_CE = ESH.TP_IDCE INNER JOIN TP_AprendizajeEsperado E ON D.IDTP_AE = E.TP_IDAE WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.TP_IDCE > 1 GROUP BY ESH.TP_IDCE, ESH.clave, D.IDTP_AE, E.Clave ORDER BY ESH.Clave, ESH.Clave"
            ElseIf prueba.Tipo = "Libre" Then
                .CommandText = "SELECT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, E.Nombre AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAH ESH ON D.IdOAH = ESH.IdOAH INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E + R.F + R.G + R.H > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, ESH.Nombre"
            ElseIf prueba.Tipo = "Curr" Or prueba.Tipo = "Diag" Or prueba.Tipo = "PME" Then
                .CommandText = "SELECT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, E.Nombre AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAH ESH ON D.IdOAH = ESH.IdOAH INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY Habilidad, ESH.Nombre"
            ElseIf prueba.Tipo = "SIMCE" Then
                ' SIMCE prefixes the parent skill name with its subject here but not in the skills
                ' query, so the Habilidad texts that the two sorts use differ for this Tipo.
                .CommandText = "SELECT DISTINCT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento', '' AS 'Nivel' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAH ESH ON D.IdOAH = ESH.IdOAH INNER JOIN RelHabsOAH ES ON ESH.IdOAH = ES.IdOAH INNER JOIN HabsEnRel ER ON ES.IdHabilidad = ER.IdHabilidad INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, A.Nombre, ESH.Nombre, RA.IdRel, D.IdHabilidad, E.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "PTU" Then
                .CommandText = "SELECT DISTINCT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, E.Nombre AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAHPTU ESH ON D.IdOAH = ESH.IdOAH INNER JOIN HabilidadesPTU E ON D.IdHabilidad = E.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY ESH.Nombre"
            ElseIf prueba.Tipo = "Universitario" Then
                .CommandText = "SELECT DISTINCT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, E.Nombre AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAHUniversitario ESH ON D.IdOAH = ESH.IdOAH INNER JOIN HabilidadesUniversitario E ON D.IdHabilidad = E.IdHabilidades WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, ESH.Nombre, D.IdHabilidad, E.Nombre ORDER BY ESH.Nombre"
            Else
                .CommandText = "SELECT DISTINCT ESH.IdOAH, ESH.Nombre AS 'OAH', CAST('0' AS SIGNED) AS 'B', CAST('0' AS SIGNED) AS 'M', CAST('0' AS SIGNED) AS 'O', CAST('0' AS SIGNED) AS 'PB', D.IdHabilidad, CONCAT('(',A.Nombre,') ',E.Nombre) AS 'Habilidad', CAST('0' AS DECIMAL(4,2)) AS 'Rendimiento' FROM Respuestas" & prueba.Tipo & " R INNER JOIN EjesHabs" & prueba.Tipo & " D ON R.IdPrueba = D.IdPrueba INNER JOIN OAH ESH ON D.IdOAH = ESH.IdOAH INNER JOIN RelHabsOAH ES ON ESH.IdOAH = ES.IdOAH INNER JOIN HabsEnRel ER ON ES.IdHabilidad = ER.IdHabilidad INNER JOIN Habilidades E ON D.IdHabilidad = E.IdHabilidad INNER JOIN RelAsigGrad RA ON ER.IdRel = RA.IdRel INNER JOIN Asignaturas A ON RA.IdAsignatura = A.IdAsignatura WHERE R.Pregunta = D.Pregunta AND D.IdPrueba = @prueba AND R.Forma = '1' AND (R.A + R.B + R.C + R.D + R.E > 0) AND ESH.IdOAH > 1 GROUP BY ESH.IdOAH, A.Nombre, ESH.Nombre, RA.IdRel, D.IdHabilidad, E.Nombre ORDER BY D.IdHabilidad"
            End If
        End With
        Try
            ' Unlike the adapter fills, ExecuteReader needs an open connection, so cn is opened
            ' and closed by hand here, and the Catch closes it as well.
            cn.Open()
            dtR.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("F Se produjo un error al cargar los ejes asignados a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            Return datos
        End Try

        ' These Sort strings set the order the loops below walk. Setting Sort throws if a named
        ' column is missing, and every variant aliases its name columns to Habilidad and OAH, so
        ' these two work for all Tipo values.
        dtE.DefaultView.Sort = "Habilidad ASC"
        dtR.DefaultView.Sort = "Habilidad ASC, OAH ASC"

        ' Curr and SIMCE name their columns OAE and Indicador, while every other Tipo uses Eje and
        ' Area.
        If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
            dt.DefaultView.Sort = "OAE ASC"
            dtHab.DefaultView.Sort = "OAE ASC, Indicador ASC"
        Else
            dt.DefaultView.Sort = "Eje ASC"
            ' For TP, dtHab has no columns, so the Eje sort throws. The empty Catch absorbs that
            ' and leaves dtHab unsorted.
            Try
                dtHab.DefaultView.Sort = "Eje ASC, Area ASC"
            Catch ex As Exception
            End Try
        End If
        'Generación del ListView en dos partes, primero Ejes y despues Habilidades--->
        datos(1) = dt.Rows.Count = 0
        ' Together with datos(1), these flags record which result sets are empty: 1 the axes or
        ' OAE, 2 their children, 3 the skills, 4 the OAH. They are set before flattening and not
        ' changed afterwards.
        datos(2) = dtHab.Rows.Count = 0
        datos(3) = dtE.Rows.Count = 0
        datos(4) = dtR.Rows.Count = 0
        ' The output schema, in the column order the copy loops write by index, is Id, Nombre, B,
        ' M, O, PB, Color, Rendimiento, Nivel. Values from the queries' SIGNED and DECIMAL columns
        ' are converted to these column types on assignment.
        CType(datos(0), DataTable).Columns.Add("Id", GetType(Long))
        CType(datos(0), DataTable).Columns.Add("Nombre", GetType(String))
        CType(datos(0), DataTable).Columns.Add("B", GetType(Decimal))
        CType(datos(0), DataTable).Columns.Add("M", GetType(Decimal))
        CType(datos(0), DataTable).Columns.Add("O", GetType(Decimal))
        CType(datos(0), DataTable).Columns.Add("PB", GetType(Integer))
        CType(datos(0), DataTable).Columns.Add("Color", GetType(Long))
        CType(datos(0), DataTable).Columns.Add("Rendimiento", GetType(Decimal))
        CType(datos(0), DataTable).Columns.Add("Nivel", GetType(String))
        ' The Total row is row 0, with Id left DBNull. Its Color of -2 sets it apart from group
        ' headers (-1), top-level items (0 from the queries) and child rows, which carry their
        ' parent id.
        CType(datos(0), DataTable).Rows.Add()
        CType(datos(0), DataTable)(0)(1) = "Total"
        CType(datos(0), DataTable)(0)(2) = 0
        CType(datos(0), DataTable)(0)(3) = 0
        CType(datos(0), DataTable)(0)(4) = 0
        CType(datos(0), DataTable)(0)(5) = 0
        CType(datos(0), DataTable)(0)(6) = -2
        CType(datos(0), DataTable)(0)(7) = 0
        CType(datos(0), DataTable)(0)(8) = ""

        'Carga de datos a ejes y habs
        Dim iHab As Integer = 0
        ' The axes block is written only when dt has rows: a header, then each axis in sorted
        ' order followed by its children. For example, axis 5 with area 12 (IdEje 5) gives a
        ' header with Color -1, row 5 with Color 0, and row 12 with Color 5.
        If dt.Rows.Count > 0 Then
            CType(datos(0), DataTable).Rows.Add()
            ' The label is "Objetivos Aprendizaje" for Curr, SIMCE and TP and "Ejes" for every
            ' other Tipo. The header gets only a name and Color -1, and its other cells stay
            ' DBNull.
            If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = "Objetivos Aprendizaje"
            ElseIf prueba.Tipo = "TP" Then
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = "Objetivos Aprendizaje"
            Else
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = "Ejes"
            End If

            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = -1  'color grupo objetivos aprendizaje
            ' DefaultView.ToTable yields the rows in the sort set above, so axes are listed by
            ' name.
            For Each r As DataRow In dt.DefaultView.ToTable.Rows
                CType(datos(0), DataTable).Rows.Add()
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(0) = r(0)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = r(1)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(2) = r(2)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(3) = r(3)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(4) = r(4)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(5) = r(5)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = r(6)
                ' Columns 0 to 7 line up one-to-one between dt and the output. Nivel is copied
                ' separately because PTU returns no such column, and for PTU it stays DBNull.
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(7) = r(7)
                'Si se modifica el orden de las columnas en la consulta se debe modificar esto
                If prueba.Tipo <> "PSU" And prueba.Tipo <> "PTU" Then CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(8) = r(8)
                ' iHab starts at 0 for every axis and the loop scans all of dtHab, so children are
                ' found wherever they sit. dtHab is indexed directly here, not through
                ' DefaultView.ToTable as dtR is below.
                If iHab < dtHab.Rows.Count Then
                    While iHab < dtHab.Rows.Count
                        ' Column 6 of dtHab is the parent id, so an area with IdEje 5 matches only
                        ' the axis whose Id is 5.
                        If dtHab(iHab)(6) = r(0) Then
                            CType(datos(0), DataTable).Rows.Add()
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(0) = dtHab(iHab)(0)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = dtHab(iHab)(1)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(2) = dtHab(iHab)(2)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(3) = dtHab(iHab)(3)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(4) = dtHab(iHab)(4)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(5) = dtHab(iHab)(5)
                            ' The child's Color cell receives the parent id. Rendimiento comes
                            ' from column 8 and Nivel from column 9, because dtHab carries the
                            ' parent id and name in columns 6 and 7.
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = dtHab(iHab)(6)
                            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(7) = dtHab(iHab)(8)
                            'Si se modifica el orden de las columnas en la consulta se debe modificar esto
                            If prueba.Tipo <> "PSU" And prueba.Tipo <> "PTU" Then CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(8) = dtHab(iHab)(9)
                        End If
                        ' iHab advances whether or not the row matched, so each scan reaches the
                        ' end of dtHab.
                        iHab += 1
                    End While
                End If
                ' The reset lets the next axis scan dtHab from the start again.
                iHab = 0
            Next
        End If
        'Generación del ListView en dos partes, primero Ejes y despues Habilidades--->
        If dtE.Rows.Count > 0 Then
            ' iHabs is declared once for the whole skills loop and never reset, unlike iHab above.
            ' The OAH walk is a merge that continues from where the previous skill stopped.
            Dim iHabs As Integer = 0
            CType(datos(0), DataTable).Rows.Add()
            ' The label is "Aprendizajes Esperados" for TP and "Habilidades" otherwise, with Color
            ' -1 like the axes header.
            If prueba.Tipo = "TP" Then
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = "Aprendizajes Esperados"
            Else
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = "Habilidades"
            End If
            CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = -1  'color grupo habilidades
            ' Skills come out in Habilidad order, with each skill's OAH appended right after it.
            For Each r As DataRow In dtE.DefaultView.ToTable.Rows
                CType(datos(0), DataTable).Rows.Add()
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(0) = r(0)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = r(1)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(2) = r(2)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(3) = r(3)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(4) = r(4)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(5) = r(5)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = r(6)
                CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(7) = r(7)
                'Si se modifica el orden de las columnas en la consulta se debe modificar esto
                If prueba.Tipo <> "PSU" And prueba.Tipo <> "PTU" Then CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(8) = r(8)
                If iHabs < dtR.Rows.Count Then
                    ' The merge needs dtR, sorted by Habilidad then OAH, to list each skill's OAH
                    ' together and in the same skill order as dtE. That holds when dtR's Habilidad
                    ' text equals dtE's for the same id. The walk stops at the first OAH whose
                    ' parent id differs and resumes only when a later skill has that id. With
                    ' skills 7 then 9 and OAH parents 7, 7, 9, skill 7 takes the first two and
                    ' skill 9 the third.
                    While iHabs < dtR.Rows.Count AndAlso (CInt(dtR.DefaultView.ToTable()(iHabs)(6)) = CInt(r(0)))
                        CType(datos(0), DataTable).Rows.Add()
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(0) = dtR.DefaultView.ToTable()(iHabs)(0)
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(1) = dtR.DefaultView.ToTable()(iHabs)(1)
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(2) = dtR.DefaultView.ToTable()(iHabs)(2)
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(3) = dtR.DefaultView.ToTable()(iHabs)(3)
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(4) = dtR.DefaultView.ToTable()(iHabs)(4)
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(5) = dtR.DefaultView.ToTable()(iHabs)(5)
                        ' As with the axis children, Color receives the parent skill id from
                        ' column 6, and Rendimiento comes from column 8.
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(6) = dtR.DefaultView.ToTable()(iHabs)(6)
                        ' The Nivel block that follows is empty, so OAH rows leave Nivel as DBNull
                        ' for every Tipo.
                        CType(datos(0), DataTable)(CType(datos(0), DataTable).Rows.Count - 1)(7) = dtR.DefaultView.ToTable()(iHabs)(8)
                        'Si se modifica el orden de las columnas en la consulta se debe modificar esto
                        If prueba.Tipo <> "PSU" And prueba.Tipo <> "PTU" Then
                        End If
                        iHabs += 1
                    End While
                End If
            Next
        End If
        ' On success, slot 0 holds at least the Total row, followed by whichever blocks had rows.
        Return datos
    End Function
End Class
