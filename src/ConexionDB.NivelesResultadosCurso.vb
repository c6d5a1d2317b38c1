' Builds and runs one MySQL aggregate query that counts, per course, how many students' results on
' one test fall into each of three or four score bands, and returns the counts as a DataTable. The
' caller chooses the cut-off points, the band column names and the per-level labels. The method
' uses the class's shared connection, command and adapter, so it resets their connection string
' and parameters before each run. The query variant depends on the band count, on whether only
' students tied to the test's assignment are counted, and on the test type, which also picks the
' result, test and distribution tables.
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms
Imports System.Data
Imports System.Management
Imports System.Security.Cryptography
Imports System.Data.Odbc
Imports MySqlBackup


Partial Public Class ConexionDB

#Region "TROZOS DE AQUI"

    ''' <summary>
    ''' The result has the columns IdNivel, cliente, IdCurso, Curso, and then one count column per
    ''' band, named by nombre1 to nombre3, or nombre1 to nombre4 when cantidad is 4. With cantidad
    ''' 3, corte3 and nombre4 are ignored.
    ''' </summary>
    Public Shared Function getNivelesResultadosCurso(ByVal rutacn As String, ByVal ID As String, ByVal cliente As String, ByVal tipo As String, ByVal ClasActivo As Boolean, Optional ByVal niv1 As String = "", Optional ByVal niv2 As String = "", Optional ByVal niv3 As String = "", Optional cantidad As Integer = 3, Optional ByVal corte1 As Decimal = 0, Optional ByVal corte2 As Decimal = 0, Optional ByVal corte3 As Decimal = 0, Optional ByVal nombre1 As String = "", Optional ByVal nombre2 As String = "", Optional ByVal nombre3 As String = "", Optional ByVal nombre4 As String = "") As DataTable

        ' Invariant culture keeps the decimal point in the SQL text: 42.5 becomes "42.5" and not
        ' "42,5", which a comma-decimal culture would produce and which would split the number
        ' inside the query.
        Dim txtCorte1 As String = corte1.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte2 As String = corte2.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte3 As String = corte3.ToString(Globalization.CultureInfo.InvariantCulture)
        'Obtenemos el cliente
        Dim conuniv As String = EsInstitucional(ID, tipo, rutacn)
        Dim nomcliente As String = ""
        Dim flecha As String = ""
        ' The client name and "->" are added only when EsInstitucional returns something other
        ' than "0". In that case a course label reads client name, then "->", then course name,
        ' then level label. Otherwise both stay empty, and CONCAT leaves just the course name and
        ' level label.
        If conuniv <> "0" Then
            nomcliente = NombreCliente(cliente)
            flecha = "->"
        End If

        ' The band names go inside backtick-quoted column aliases, so each embedded backtick is
        ' doubled to keep the identifier closed where it should be.
        nombre1 = Replace(nombre1, "`", "``")
        nombre2 = Replace(nombre2, "`", "``")
        nombre3 = Replace(nombre3, "`", "``")
        nombre4 = Replace(nombre4, "`", "``")
        ' The test type is appended to table names, giving Resultados<tipo>, Pruebas<tipo> and
        ' DistEnsayos<tipo>. It gets the same backtick doubling for that reason.
        Dim tipoId As String = Replace(tipo, "`", "``")

        Dim dt As New DataTable()

        ' cn and cmd are shared fields, so every call points them at the given connection string
        ' before querying.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' A cantidad other than 3 or 4 matches no branch here, and no query text is assigned in
        ' this method.
        If cantidad = 3 Then
            ' When ClasActivo is true, rows are grouped by the student-course relation's level.
            ' The Curso label then gets @niv1, @niv2 or @niv3 appended for levels '1', '2' and
            ' '3'. In MySQL, any other level makes the CASE return NULL, which turns the whole
            ' CONCAT into NULL.
            If ClasActivo Then
                'Si es alumnos que desarrollaron la clase
                If tipo = "PSU" Then
                    ' The score is B*100/(B+M+O). For example, with corte1=40, corte2=70 and B=30,
                    ' M=10, O=10, the score is 3000/50 = 60, so the student counts in the nombre2
                    ' band (>=40 and <70). When B+M+O is 0, MySQL yields NULL, and the row falls
                    ' into no band. Only relations listed in DistEnsayos for the test's IdEnsayo
                    ' are counted.
                    cmd.CommandText = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from `DistEnsayos" + tipoId + "` where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                ElseIf tipo = "SIMCE" Then
                    ' This variant compares the column P directly against the cut-offs instead of
                    ' computing a percentage. The relation filter through DistEnsayos is the same
                    ' as in the PSU variant.
                    cmd.CommandText = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "`,count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from `DistEnsayos" + tipoId + "` where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                Else
                    ' For other test types, the relation is matched directly to the test's own
                    ' IdRel rather than looked up through DistEnsayos.
                    cmd.CommandText = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel=P.IdRel group by IdNivel, cliente, IdCurso"
                End If
            Else
                'Si son todos los alumnos, no compara por niveles
                If tipo = "PSU" Then
                    ' When ClasActivo is false, all students are counted. IdNivel is fixed at 1,
                    ' and rows are grouped only by client and course. Taking distinct IdAlumno and
                    ' IdCurso pairs means a student with several relations to the same course is
                    ' counted once per course.
                    cmd.CommandText = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre) AS Curso  , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                ElseIf tipo = "SIMCE" Then
                    ' This is the all-students SIMCE variant, which bands on column P as in the
                    ' level-grouped SIMCE query.
                    cmd.CommandText = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre) AS Curso  , count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "` ,count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                Else
                    cmd.CommandText = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre) AS Curso  , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                End If
            End If
        ElseIf cantidad = 4 Then
            ' Four bands use corte1 to corte3 as ascending limits: below corte1, [corte1, corte2),
            ' [corte2, corte3), and from corte3 up. The limits are not reordered, so the caller
            ' must pass them ascending for the bands to split cleanly.
            If ClasActivo Then
                'Si es alumnos que desarrollaron la clase

                If tipo = "PSU" Or tipo = "SIMCE" Then
                    ' In the four-band case, PSU and SIMCE share this query: the percentage score,
                    ' with relations filtered through DistEnsayos for the test's IdEnsayo.
                    cmd.CommandText = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as `" + nombre4 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel in (select IdRel from `DistEnsayos" + tipoId + "` where IdEnsayo=P.IdEnsayo) group by IdNivel, cliente, IdCurso"
                Else
                    ' Other test types match the relation directly to the test's IdRel, as in the
                    ' three-band case.
                    cmd.CommandText = "SELECT RA.IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as `" + nombre4 + "`  FROM `Resultados" + tipoId + "` R INNER JOIN RelAlumCur RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba and RA.IdRel=P.IdRel group by IdNivel, cliente, IdCurso"
                End If
            Else
                'Si son todos los alumnos, no compara por niveles
                If tipo = "PSU" Or tipo = "SIMCE" Then
                    ' This is the four-band all-students query, deduplicating student-course pairs
                    ' and grouping by client and course only.
                    cmd.CommandText = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre) AS Curso  , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as `" + nombre4 + "` FROM `Resultados" + tipoId + "` R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                Else
                    cmd.CommandText = "SELECT 1 as IdNivel , @cliente as cliente, C.IdCurso, CONCAT( @nomcliente, @flecha,C.Nombre) AS Curso  , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as `" + nombre1 + "` ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as `" + nombre2 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as `" + nombre3 + "`,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as `" + nombre4 + "` FROM `Resultados" + tipoId + "` R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join `Pruebas" + tipoId + "` P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba group by cliente, IdCurso"
                End If
            End If
        End If

        ' The shared command may still carry parameters from an earlier call. Clearing them first
        ' avoids adding a second @id or @cliente.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@cliente", cliente)
        cmd.Parameters.AddWithValue("@nomcliente", nomcliente)
        cmd.Parameters.AddWithValue("@flecha", flecha)
        ' The level labels are bound even in the all-students variants, which do not reference
        ' them. Binding extra parameters does no harm to those queries.
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)

        ' The shared adapter is pointed at the prepared command, so Fill runs exactly the query
        ' built above.
        da.SelectCommand = cmd
        Try
            ' On any failure, a critical message box shows the error text. Nothing is rethrown, so
            ' the caller cannot tell an error from a test with no results except through that
            ' dialog.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de niveles de cursos seleccionados. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        ' After a failure, the returned table is empty or holds whatever rows Fill loaded before
        ' the error.
        Return dt
    End Function

#End Region

End Class
