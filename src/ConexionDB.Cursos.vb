' Loads course lists from a MySQL database into DataTables: all active courses, all courses with
' their active flag, courses filtered by exam type, courses with results for a given test, and one
' student's course per grade. Every method points the shared connection cn at the given connection
' string, reuses the shared command cmd and adapter da, sets new SQL and parameters, and fills a
' fresh table. Because cmd, its parameter list and cn are shared, calls must not overlap. Query
' failures are shown in a message box, and the table is returned as it stands. Result-based
' queries choose their tables through NombreTabla, then sort and de-duplicate through the table's
' DefaultView.
#Region "Option/Import"
Option Explicit On
Option Strict On
Imports System.Windows.Forms.DataVisualization.Charting
Imports MySql.Data.MySqlClient
Imports System.Management
Imports System.Security.Cryptography
Imports Talnevio.ClsCorrecion
#End Region

Partial Public Class ConexionDB

#Region "Atributos"

#End Region

#Region "Cursos"

    ''' <summary>
    ''' Returns active courses only, with columns Curso, Grado, IdCurso and IdGrado, ordered by
    ''' grade id and then course name. Fill opens and closes cn itself, so no explicit Open is
    ''' needed.
    ''' </summary>
    Public Shared Function loadCursos(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds, so this lets long queries run for a very long time before the
        ' command gives up.
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT C.Nombre AS Curso, G.Nombre AS Grado, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE C.Activo = '1' ORDER BY G.IdGrado ASC, C.Nombre ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            ' ErrorToString gives the text of the current error. The caller still receives dt, so
            ' callers must handle an empty table rather than expect an exception.
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Same query as the parameterless loadCursos but without the Activo filter, and with an added
    ''' Activo column so callers can tell inactive courses apart.
    ''' </summary>
    Public Shared Function loadCursosV(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT C.Nombre AS Curso, G.Nombre AS Grado, C.IdCurso, G.IdGrado, C.Activo FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado ORDER BY G.IdGrado ASC, C.Nombre ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns active courses for one exam type; asig is read as an essay id for SIMCE, a module id
    ''' for TP, and a RelAsigGrad relation id for the default branch.
    ''' </summary>
    Public Shared Function loadCursos(ByVal rutacn As String, ByVal asig As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Select Case tipo
            ' Grade ids strictly between 8 and 13 give grades 9, 10, 11 and 12; the PTU branch
            ' uses the identical filter.
            Case "PSU"
                ' Modificación: Cursos de 3° o 4° Medio, sean Plan Común o TP
                cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE G.IdGrado > 8 AND G.IdGrado < 13 AND C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
            ' Keeps only grades whose id is outside 1–12, 20 and 21.
            Case "Universitario" 'cursos distintos a salas de clases
                cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE not G.IdGrado in (1,2,3,4,5,6,7,8,9,10,11,12,20,21) AND C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
            Case "PTU"
                cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado WHERE G.IdGrado > 8 AND G.IdGrado < 13 AND C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
            Case "SIMCE"
                ' A course is listed when its grade is linked through RelAsigGrad to a relation
                ' that DistEnsayosSIMCE assigns to essay @asig.
                cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayosSIMCE DE ON R.IdRel = DE.IdRel WHERE DE.IdEnsayo = @asig AND C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
            Case "TP"
                ' Joins on the module's grade rather than on Grados, so IdGrado is read from the
                ' course itself.
                cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, C.IdGrado FROM Cursos C INNER JOIN TP_Modulo M ON M.IdGrado = C.IdGrado WHERE M.IDTP_Mod = @asig AND C.Activo = 1 ORDER BY M.IdGrado ASC, C.Nombre ASC"
            Case Else
                If tipo = "Test" Then
                    ' No relation filter: every grade that has at least one RelAsigGrad row
                    ' qualifies, and there is no DISTINCT, so a course can repeat once per
                    ' matching relation.
                    cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
                Else
                    cmd.CommandText = "SELECT C.Nombre AS Curso, C.IdCurso, G.IdGrado FROM Cursos C INNER JOIN Grados G ON C.IdGrado = G.IdGrado INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE R.IdRel = @asig AND C.Activo = 1 ORDER BY G.IdGrado ASC, C.Nombre ASC"
                End If
        End Select
        ' Clearing removes parameters left on the shared command by earlier calls. @asig is added
        ' for every tipo so the branches that reference it are bound.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@asig", asig)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns courses whose students have rows in the results table for test id. When niv1 is
    ''' non-empty, one row is returned per course and level, with the level label appended to the
    ''' course name.
    ''' </summary>
    Public Shared Function loadCursos(ByVal rutacn As String, ByVal asig As Long, ByVal tipo As String, ByVal id As Long, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Obtengo solo los cursos que rindieron la prueba con id = a "id"
        If (tipo = "PSU" Or tipo = "SIMCE") Then
            ' An empty niv1 means no level split, so IdNivel is fixed at 0 and Curso is the plain
            ' course name.
            If niv1.Length = 0 Then
                ' For PSU and SIMCE, the enrollment's relation must be distributed for the test's
                ' essay and match the course's grade. Table names come from NombreTabla, for
                ' example "Resultados" and "PSU" give `ResultadosPSU`.
                cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("DistEnsayos", tipo) & " D ON D.IdRel = RA.IdRel INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE P.IdPrueba = @id"
            Else
                ' Levels 1, 2 and 3 map to niv1, niv2 and niv3. Example: course "4A" at level 2
                ' with niv2 " Bio" gives "4A Bio". Any other level makes the CASE NULL, and in
                ' MySQL CONCAT with NULL is NULL.
                cmd.CommandText = "SELECT DISTINCT CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("DistEnsayos", tipo) & " D ON RA.IdRel = D.IdRel INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE P.IdPrueba = @id"
            End If
        Else
            If tipo = "Test" Then
                If niv1.Length = 0 Then
                    ' For Test, any course of a student with results for id is listed, with no
                    ' relation or essay restriction.
                    cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
                Else
                    cmd.CommandText = "SELECT DISTINCT CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
                End If
            Else
                If niv1.Length = 0 Then
                    ' For other types, the test's own IdRel must equal the enrollment's relation,
                    ' so a student's other enrollments are excluded.
                    cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel WHERE P.IdPrueba = @id"
                Else
                    cmd.CommandText = "SELECT DISTINCT CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel WHERE P.IdPrueba = @id"
                End If
            End If
        End If

        ' All four parameters are bound on every path, even when the chosen SQL uses only @id.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los cursos evaluados en esta prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' On failure, the sort and distinct steps are skipped and the raw table is returned.
            GoTo salir
        End Try
        ' Sorting uses the raw Nombre rather than the level-suffixed Curso, so the levels of one
        ' course stay together in IdNivel order.
        dt.DefaultView.Sort = "IdGrado ASC, Nombre ASC, IdNivel ASC"
        ' ToTable with distinct=True builds a new table in the view's sorted order, keeping one
        ' row per distinct combination of the five columns.
        dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre")
salir:
        Return dt
    End Function


    ''' <summary>
    ''' Lists courses with enrollments tied to asig, without requiring any results: for PSU and
    ''' SIMCE asig is an essay id, and otherwise it is a relation id. The grade can be narrowed to
    ''' 12 and/or 11.
    ''' </summary>
    Public Shared Function loadCursosTodosLosQueTiene(ByVal rutacn As String, ByVal asig As Long, ByVal tipo As String, Optional ByVal iv As Boolean = True, Optional ByVal iii As Boolean = True) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If (tipo = "PSU" Or tipo = "SIMCE") Then
            ' asig is a Long, so its decimal text is appended directly to the SQL instead of being
            ' bound as a parameter.
            cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM RelAlumCur RA INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("DistEnsayos", tipo) & " D ON D.IdRel = RA.IdRel INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado  WHERE  D.IdEnsayo = " & asig.ToString
        Else
            If tipo = "Test" Then
                cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM RelAlumCur RA INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado WHERE RA.IdRel = " & asig.ToString
            Else
                cmd.CommandText = "SELECT DISTINCT C.Nombre AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre FROM RelAlumCur RA INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado WHERE RA.IdRel = " & asig.ToString
            End If
        End If

        ' Example: iv and iii both True (the default) appends " and ( AG.IdGrado=12 or
        ' AG.IdGrado=11 )". iv alone gives grade 12, iii alone gives 11, and both False adds no
        ' grade filter.
        If iv Or iii Then
            cmd.CommandText = cmd.CommandText & " and ("
            If iv And iii Then
                cmd.CommandText = cmd.CommandText & " AG.IdGrado=12 or AG.IdGrado=11"
            Else
                If iv Then
                    cmd.CommandText = cmd.CommandText & " AG.IdGrado=12"
                Else
                    cmd.CommandText = cmd.CommandText & " AG.IdGrado=11"
                End If
            End If
            cmd.CommandText = cmd.CommandText & " )"
        End If

        ' The query binds nothing, but clearing stops stale parameters from earlier calls from
        ' riding along on the shared command.
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un Error al obtener los cursos evaluados en esta prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            GoTo salir
        End Try
        dt.DefaultView.Sort = "IdGrado ASC, Nombre ASC, IdNivel ASC"
        dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre")
salir:
        Return dt
    End Function


    ''' <summary>
    ''' Like the level-aware loadCursos, but also PTU-aware, and it adds a cliente column. For
    ''' institutional tests, Curso is prefixed with the client name and "-&gt;".
    ''' </summary>
    Public Shared Function loadCursosAlcalde(ByVal cliente As String, ByVal rutacn As String, ByVal asig As Long, ByVal tipo As String, ByVal id As Long, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String) As DataTable
        Dim institucional As String = EsInstitucional(id, tipo, rutacn)
        Dim institucion As String = ""
        Dim guion As String = ""
        ' Any EsInstitucional result other than "0" turns on the prefix. Example: client name "A"
        ' and course "3B" give "A->3B".
        If Not institucional = "0" Then
            institucion = NombreCliente(cliente)
            guion = "->"
        End If

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Obtengo solo los cursos que rindieron la prueba con id = a "id"
        If (tipo = "PSU" Or tipo = "PTU" Or tipo = "SIMCE") Then
            If niv1.Length = 0 Then
                ' Without levels, this PSU/PTU/SIMCE query does not join the essay distribution,
                ' so any course of a student with results for id is listed.
                cmd.CommandText = "SELECT DISTINCT  CONCAT( @institucion, @guion,C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
            Else
                ' With levels, the enrollment's relation must also belong to the essay
                ' distribution and match the course's grade.
                cmd.CommandText = "SELECT DISTINCT CONCAT( @institucion, @guion,CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END)) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("DistEnsayos", tipo) & " D ON RA.IdRel = D.IdRel INNER JOIN RelAsigGrad AG ON RA.IdRel = AG.IdRel AND C.IdGrado = AG.IdGrado INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdEnsayo = D.IdEnsayo WHERE P.IdPrueba = @id"
            End If
        Else
            If tipo = "Test" Then
                If niv1.Length = 0 Then
                    cmd.CommandText = "SELECT DISTINCT CONCAT( @institucion, @guion,C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
                Else
                    cmd.CommandText = "SELECT DISTINCT CONCAT( @institucion, @guion,CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END)) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
                End If
            Else
                If niv1.Length = 0 Then
                    cmd.CommandText = "SELECT DISTINCT CONCAT( @institucion, @guion,C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
                Else
                    cmd.CommandText = "SELECT DISTINCT CONCAT( @institucion, @guion,CONCAT(C.Nombre,CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END)) AS Curso, C.IdCurso, C.IdGrado, RA.IdNivel, C.Nombre, CAST(@cliente AS SIGNED) as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba AND P.IdRel = RA.IdRel WHERE P.IdPrueba = @id"
                End If
            End If
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@institucion", institucion)
        cmd.Parameters.AddWithValue("@guion", guion)
        ' @cliente is bound as the string passed in, and MySQL's CAST(... AS SIGNED) turns it into
        ' the integer cliente column.
        cmd.Parameters.AddWithValue("@cliente", cliente)
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los cursos evaluados en esta prueba Alcalde. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            GoTo salir
        End Try
        dt.DefaultView.Sort = "IdGrado ASC, Nombre ASC, IdNivel ASC"
        ' cliente is part of the distinct key, so every row carries the same value and the output
        ' keeps one row per course and level.
        dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre", "cliente")
salir:
        Return dt
    End Function


    ''' <summary>
    ''' Returns the courses of students with results for test id, in the same six-column shape as
    ''' loadCursosAlcalde, with cliente fixed at 0 and no level split.
    ''' </summary>
    Public Shared Function loadCursosRindenPrueba(ByVal rutacn As String, ByVal tipo As String, ByVal id As Long) As DataTable
        Dim institucion As String = ""
        Dim guion As String = ""
        Dim cliente As Long = 0

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'Obtengo solo los cursos que rindieron la prueba con id = a "id"
        If (tipo = "PSU" Or tipo = "SIMCE") Then
            ' Both branches build the same SQL; institucion, guion and cliente are written into
            ' the text as literals, and only @id is bound.
            cmd.CommandText = "SELECT DISTINCT CONCAT( '" & institucion & "', '" & guion & "',C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, " & cliente & " as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
        Else
            cmd.CommandText = "SELECT DISTINCT CONCAT( '" & institucion & "', '" & guion & "',C.Nombre) AS Curso, C.IdCurso, C.IdGrado, CAST('0' AS SIGNED) AS IdNivel, C.Nombre, " & cliente & " as cliente FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN RelAlumCur RA ON R.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON RA.IdCurso = C.IdCurso INNER JOIN " & NombreTabla("Pruebas", tipo) & " P ON P.IdPrueba = R.IdPrueba WHERE P.IdPrueba = @id"
        End If

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener los cursos evaluados en esta prueba Alcalde. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            GoTo salir
        End Try
        dt.DefaultView.Sort = "IdGrado ASC, Nombre ASC, IdNivel ASC"
        ' Sorting and distinct run on the same columns as in loadCursosAlcalde, giving tables of
        ' the same layout.
        dt = dt.DefaultView.ToTable(True, "Curso", "IdCurso", "IdGrado", "IdNivel", "Nombre", "cliente")
salir:
        Return dt
    End Function


    ''' <summary>
    ''' Returns one row per grade: IdGrado, Grado, the student's IdCurso in that grade, and Activo,
    ''' which is True when the student is enrolled in a course of that grade.
    ''' </summary>
    Public Shared Function loadCursos(ByVal rutacn As String, ByVal alumno As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT G.IdGrado, G.Nombre AS Grado FROM Grados G ORDER BY G.IdGrado"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos del alumno. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            GoTo salir
        End Try

        ' These columns land at positions 2 and 3, which the loop writes through dr(2) and dr(3).
        dt.Columns.Add("IdCurso", System.Type.GetType("System.Int64"))
        dt.Columns.Add("Activo", System.Type.GetType("System.Boolean"))

        ' Only cell values change inside the loop, not the Rows collection, so iterating while
        ' assigning is allowed.
        For Each dr As DataRow In dt.Rows
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alumno", alumno)
            ' dr(0) is IdGrado, the first column of the grades query.
            cmd.Parameters.AddWithValue("@grado", dr(0))
            Try
                ' ExecuteScalar needs an open connection, unlike Fill, so cn is opened and closed
                ' around each grade's two queries.
                cn.Open()
                cmd.CommandText = "SELECT C.IdCurso FROM Grados G INNER JOIN Cursos C ON G.IdGrado = C.IdGrado INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso WHERE R.IdAlumno = @alumno AND G.IdGrado = @grado"
                ' With no enrollment, ExecuteScalar returns Nothing and CInt makes it 0. With
                ' several courses in one grade, the first row returned wins.
                dr(2) = CInt(cmd.ExecuteScalar)
                ' The count is mapped to MySQL TRUE/FALSE, which arrive as 1/0 and are converted
                ' by CBool.
                cmd.CommandText = "SELECT CASE U.Esta WHEN 0 THEN FALSE ELSE TRUE END FROM (SELECT COUNT(C.IdCurso) AS Esta FROM Grados AS G INNER JOIN Cursos AS C ON G.IdGrado = C.IdGrado INNER JOIN RelAlumCur AS R ON C.IdCurso = R.IdCurso WHERE (R.IdAlumno = @alumno) AND (G.IdGrado = @grado)) U"
                dr(3) = CBool(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                ' The connection is closed and the loop stops, so grades after the failing one
                ' keep empty IdCurso and Activo cells.
                MsgBox("Se produjo un error al cargar los cursos del alumno. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
                GoTo salir
            End Try
        Next
salir:
        Return dt
    End Function

    ''' <summary>
    ''' Returns the IdCurso of the first row found for the student's enrollments. The result is 0
    ''' when the student has none, because CInt(Nothing) is 0, and also 0 when the query fails.
    ''' </summary>
    Public Shared Function loadCursoAlumno(ByVal rutacn As String, ByVal alumno As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim curso As Integer = 0
        cmd.CommandText = "SELECT C.IdCurso FROM Cursos C INNER JOIN RelAlumCur R ON C.IdCurso = R.IdCurso WHERE R.IdAlumno = @alumno"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@alumno", alumno)
        Try
            cn.Open()
            curso = CInt(cmd.ExecuteScalar)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los cursos existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return curso
    End Function

    ''' <summary>
    ''' Builds a quoted MySQL identifier from prefix plus tipo, doubling any backtick so the name
    ''' cannot close the quotes early. Example: "Pruebas" and "SIMCE" give `PruebasSIMCE`. This is
    ''' needed because table names cannot be bound as parameters.
    ''' </summary>
    Private Shared Function NombreTabla(ByVal prefijo As String, ByVal tipo As String) As String
        Return "`" & (prefijo & tipo).Replace("`", "``") & "`"
    End Function

#End Region

End Class
