Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB


    ''' <summary>
    ''' Builds a per-course table for test ID whose band columns hold percentages of each course's
    ''' students, not counts. An inner query counts students per score band, and an outer query
    ''' divides each count by the row total. Only cantidad of 3 or 4 builds a query. corte3 and
    ''' nombre4 are read only with four bands, and niv1 to niv3 label rows only when ClasActivo is
    ''' set.
    ''' </summary>
    Public Shared Function getNivelesResultadosCursoPorcentaje(ByVal rutacn As String, ByVal ID As String, ByVal cliente As String, ByVal tipo As String, ByVal ClasActivo As Boolean, Optional ByVal niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "", Optional ByVal cantidad As Integer = 3, Optional ByVal corte1 As Decimal = 0, Optional ByVal corte2 As Decimal = 0, Optional ByVal corte3 As Decimal = 0, Optional ByVal nombre1 As String = "", Optional ByVal nombre2 As String = "", Optional ByVal nombre3 As String = "", Optional ByVal nombre4 As String = "") As DataTable
        ' tipo is concatenated into table names below (Resultados, Pruebas and DistEnsayos
        ' followed by tipo). So when sufijoValido rejects it, an empty DataTable is returned
        ' before any connection or query is set up.
        If Not sufijoValido(tipo) Then Return New DataTable
        ' The cut-offs go into the SQL as literals, so they are formatted with InvariantCulture to
        ' keep a period as the decimal separator. 62.5 stays 62.5 instead of becoming 62,5, which
        ' SQL would read as two values.
        Dim txtCorte1 As String = corte1.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte2 As String = corte2.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte3 As String = corte3.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim dt As New DataTable
        ' When EsInstitucional returns anything other than "0", each course label is prefixed with
        ' the client name and an arrow, so a course named 4A shows as the client name, then ->,
        ' then 4A. Otherwise both stay empty and CONCAT adds nothing for them.
        Dim es_institucional As String = EsInstitucional(ID, tipo, rutacn)
        Dim nombre_cliente As String = ""
        Dim gui As String = ""
        If es_institucional <> "0" Then
            nombre_cliente = NombreCliente(cliente)
            gui = "->"
        End If
        Dim sqlquery As String = ""
        Dim sqlsecundaria As String = ""
        ' cn, cmd and da are class-level objects used from a Shared method, so every call shares
        ' them. The connection string and command are reset here on each call before use.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout is in seconds, so long aggregations over the result tables are not
        ' stopped by the default limit.
        cmd.CommandTimeout = 999999
        If cantidad = 3 Then
            ' With ClasActivo, rows are grouped by level as well as by course, and each label gets
            ' niv1, niv2 or niv3 appended according to IdNivel. An IdNivel outside 1 to 3 makes
            ' the CASE NULL, and MySQL CONCAT then returns NULL for the whole label.
            If ClasActivo Then
                ' Score is R.B as a percentage of R.B+R.M+R.O. It is banded as below corte1, from
                ' corte1 up to but not including corte2, and corte2 or more. Example: B=7, M=2,
                ' O=1 gives 700/10 = 70, which with cut-offs 40 and 60 counts in band 3. When B, M
                ' and O are all zero the division yields NULL and the student falls in no band.
                ' Only students whose RelAlumCur row is listed in DistEnsayos for the test's
                ' IdEnsayo are counted.
                If tipo = "PSU" Then
                    sqlsecundaria = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre, " & _
                    "CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) " & _
                    "WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from DistEnsayos" & tipo & " where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                ElseIf tipo = "SIMCE" Then
                    ' For SIMCE the bands compare the P column itself against the cut-offs, with
                    ' no percentage computed, so corte1 and corte2 must be on P's own scale.
                    sqlsecundaria = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre, " & _
                    "CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) " & _
                    "WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , " & _
                    "count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as '1'," & _
                    "count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from DistEnsayos" & tipo & " where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                Else
                    ' Types other than PSU and SIMCE link students to the test by matching
                    ' RA.IdRel to P.IdRel instead of going through DistEnsayos.
                    sqlsecundaria = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre, " & _
                    "CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) " & _
                    "WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel=P.IdRel group by IdNivel, cliente, IdCurso"
                End If
            Else
                ' Without ClasActivo, levels are not separated. The distinct subquery reduces
                ' RelAlumCur to one row per student and course, so a student enrolled at several
                ' levels of one course counts once. IdNivel is fixed at 1 to keep the same columns
                ' as the per-level result.
                If tipo = "PSU" Then
                    sqlsecundaria = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre) AS Curso  , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                ElseIf tipo = "SIMCE" Then
                    ' Same grouping as the PSU branch, but the bands compare the P column
                    ' directly, as in the per-level SIMCE query.
                    sqlsecundaria = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre) AS Curso  , " & _
                    "count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as '1' ," & _
                    "count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as '2', " & _
                    "count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                Else
                    sqlsecundaria = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre) AS Curso  , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                End If
            End If
            ' The outer query turns each band count into a share of the row. Example: counts 5, 10
            ' and 5 give 25, 50 and 25. A row whose three counts are all zero divides by zero,
            ' which MySQL returns as NULL. nombre1 to nombre3 go into quoted aliases, so they pass
            ' through EscapeString first.
            sqlquery = "select A.IdNivel, A.cliente, A.IdCurso, A.Curso, (A.1*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre1) & "' , " & _
                 "(A.2*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre2) & "' ," & _
                 "(A.3*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre3) & "'" & _
                 " from (" & sqlsecundaria & ") AS A"
        ElseIf cantidad = 4 Then
            If ClasActivo Then
                ' In the four-band per-level query, SIMCE uses the same percentage score and
                ' DistEnsayos filter as PSU, not the P column.
                If tipo = "PSU" Or tipo = "SIMCE" Then
                    sqlsecundaria = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre, " & _
                    "CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) " & _
                    "WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from DistEnsayos" & tipo & " where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                Else
                    ' Remaining types keep the percentage score but use the RA.IdRel = P.IdRel
                    ' link, as in the three-band case.
                    sqlsecundaria = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre, " & _
                    "CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) " & _
                    "WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4' " & _
                    " FROM Resultados" & tipo & " R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel=P.IdRel group by IdNivel, cliente, IdCurso"
                End If
            Else
                ' The PSU branch and the other branch here build the same query apart from
                ' spacing, so SIMCE also gets the percentage score in this case.
                If tipo = "PSU" Then
                    sqlsecundaria = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre) AS Curso  , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4' " & _
                    "FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                Else
                    sqlsecundaria = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nombrecliente, @gui,C.Nombre) AS Curso  , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3'," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4' " & _
                    "FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                End If
            End If
            ' Same share calculation as with three bands, spread over four counts. Example: counts
            ' 2, 3, 3 and 2 give 20, 30, 30 and 20.
            sqlquery = "select A.IdNivel, A.cliente, A.IdCurso, A.Curso, (A.1*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre1) & "' , " & _
                 "(A.2*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre2) & "' ," & _
                 "(A.3*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre3) & "' ," & _
                 "(A.4*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre4) & "'" & _
                 " from (" & sqlsecundaria & ") AS A"
        End If

        cmd.CommandText = sqlquery
        ' Clearing first keeps parameters left on the shared cmd by an earlier call from being
        ' sent with this query.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@nombrecliente", nombre_cliente)
        cmd.Parameters.AddWithValue("@cliente", cliente)
        cmd.Parameters.AddWithValue("@gui", gui)
        ' @niv1 to @niv3 are bound even when the chosen query, the one without ClasActivo, does
        ' not reference them.
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)
        ' da reads through cmd, so CommandText and the parameters must be set before Fill runs.
        da.SelectCommand = cmd
        Try
            ' Errors are shown in a message box rather than thrown. dt is returned either way, so
            ' the caller may receive an empty table after a failed query.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de niveles de cursos seleccionados. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Builds one summary row for the whole test, with IdNivel and IdCurso fixed at 0 and Curso set
    ''' to nombre. The band columns hold raw student counts, not percentages, under the aliases
    ''' nombre1 to nombre3 or nombre4. Since there is no GROUP BY, MySQL returns exactly one row
    ''' even when no results match, with every count 0.
    ''' </summary>
    Public Shared Function getNivelesResultadoColegio(ByVal nombre As String, ByVal rutacn As String, ByVal ID As String, ByVal cliente As String, ByVal tipo As String, ByVal ClasActivo As Boolean, Optional ByVal niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "", Optional ByVal cantidad As Integer = 3, Optional ByVal corte1 As Decimal = 0, Optional ByVal corte2 As Decimal = 0, Optional ByVal corte3 As Decimal = 0, Optional ByVal nombre1 As String = "", Optional ByVal nombre2 As String = "", Optional ByVal nombre3 As String = "", Optional ByVal nombre4 As String = "") As DataTable
        ' As in the per-course function, tipo becomes part of the table names, so an invalid value
        ' returns an empty table without touching the database.
        If Not sufijoValido(tipo) Then Return New DataTable
        Dim txtCorte1 As String = corte1.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte2 As String = corte2.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte3 As String = corte3.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim dt As New DataTable
        Dim es_institucional As String = EsInstitucional(ID, tipo, rutacn)
        Dim nombre_cliente As String = ""
        Dim gui As String = ""
        If es_institucional <> "0" Then
            nombre_cliente = NombreCliente(cliente)
            gui = "->"
        End If
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Band bounds follow the per-course query: a student counts in the band whose lower
        ' cut-off is at most the score and whose upper cut-off is greater. The distinct subquery
        ' keeps a student in several levels of a course from counting twice.
        If cantidad = 3 Then
            ' With cut-offs 40 and 60, a student with B=3, M=5, O=2 scores 300/10 = 30 and counts
            ' under nombre1.
            If tipo = "PSU" Then
                cmd.CommandText = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso', @nombre AS 'Curso'  , " & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '" & MySqlHelper.EscapeString(nombre1) & "' ," & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre2) & "'," & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre3) & "' " & _
                     " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            ElseIf tipo = "SIMCE" Then
                ' SIMCE bands use the P column directly, as in the per-course SIMCE queries, so
                ' the cut-offs must be on P's scale.
                cmd.CommandText = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso', @nombre AS 'Curso'  , " & _
                     "count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as '" & MySqlHelper.EscapeString(nombre1) & "' ," & _
                     "count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre2) & "'," & _
                     "count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre3) & "' " & _
                     " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            Else
                ' Other types use the same query text as PSU. Neither has a DistEnsayos or IdRel
                ' filter here, so every result for the test counts.
                cmd.CommandText = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , " & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '" & MySqlHelper.EscapeString(nombre1) & "' ," & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre2) & "'," & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre3) & "' " & _
                     " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            End If
        ElseIf cantidad = 4 Then
            ' With four bands, PSU uses the percentage score. Every other type, SIMCE included,
            ' goes to the branch below with the same score.
            If tipo = "PSU" Then
                cmd.CommandText = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , " & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '" & MySqlHelper.EscapeString(nombre1) & "' ," & _
                    "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre2) & "',"
                ' Appends the last two bands and the FROM clause. The first part ends with a
                ' comma, so the select list continues unbroken.
                cmd.CommandText &= "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre3) & "' ," & _
                     "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre4) & "' " & _
                     "FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            Else
                ' Same four-band query as the PSU branch, built in two pieces that join at the
                ' trailing comma.
                cmd.CommandText = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , " & _
                "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '" & MySqlHelper.EscapeString(nombre1) & "' ," & _
                "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre2) & "' ," & _
                "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre3) & "',"
                ' Adds the top band, corte3 or more, and the FROM clause to complete the command.
                cmd.CommandText &= "count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '" & MySqlHelper.EscapeString(nombre4) & "' " & _
                  " FROM Resultados" & tipo & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join Pruebas" & tipo & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            End If
        End If
        ' Only @id, @nombre and @cliente appear in these queries, so only they are bound after
        ' clearing what earlier calls left on the shared cmd.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        ' @nombre fills the Curso column of the single summary row.
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@cliente", cliente)
        da.SelectCommand = cmd
        Try
            ' Failures are reported in a message box and not rethrown, and dt comes back possibly
            ' empty.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de niveles de colegios seleccionados. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function


End Class
