' Reads rows from the Unidades, OAE, Habilidades, IndicadoresEvaluacion, Areas and AreasPTU tables
' of a MySQL database and returns each result as a DataTable. Every method follows the same path:
' it points the shared cn connection at the given connection string, gives the shared cmd command
' new SQL, clears and re-adds its parameters, then opens the connection, loads the reader into a
' fresh table and closes. Several methods run a second query when the first returns no rows,
' loading the row whose Id equals 1 so the caller still gets a row. Failures are shown to the user
' in a message box and never rethrown, so callers get an empty or partial table instead of an
' exception. Because cn and cmd are shared, each call overwrites the state left by the previous
' one.
Imports System.Data
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB


    ''' <summary>
    ''' Returns active units belonging to idrel plus the unit with IdUnidad 1, which passes the OR
    ''' whatever its IdRel as long as it is active. For idrel 4, the table holds every active unit
    ''' with IdRel 4 and, if it is active, unit 1, sorted by name.
    ''' </summary>
    Public Shared Function loadUnidadesActTodas(ByVal rutacn As String, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout is in seconds, so a slow query waits a very long time before the provider
        ' gives up. Every method sets the same value because cmd is reused.
        cmd.CommandTimeout = 999999
        ' The quoted aliases become the DataTable column names, so callers that read the result by
        ' column must use 'N°', 'Descripción' and 'Propósito' rather than the stored names.
        cmd.CommandText = "SELECT U.IdUnidad,U.Nombre, U.Numero as 'N°', U.Semestre, U.Descripcion as 'Descripción', Proposito as 'Propósito' FROM Unidades U WHERE (U.IdRel = @idrel Or U.IdUnidad=1) AND U.Activo='1' ORDER BY U.Nombre ASC"
        Try
            cn.Open()
            ' Parameters are cleared because cmd is shared. Without this, parameters added by
            ' whichever method ran before would stay attached to this command.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            ' Load reads every row of the reader into dt before the connection is closed on the
            ' next line.
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            ' Errors are reported only through this message box. ErrorToString gives the message
            ' of the current Err object, and execution falls through to return whatever dt holds,
            ' normally an empty table.
            MsgBox("Se produjo un error al cargar Unidades según idrel existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            ' Closing here keeps the shared connection from staying open, which would make the
            ' next caller's Open fail.
            cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns OAE rows linked to the unit through RelUnidadOAE whose OAT column equals 'FALSE',
    ''' active or not. Activo is included so the caller can tell the two apart. IdOAE 1 is excluded
    ''' from this first query.
    ''' </summary>
    Public Shared Function loadOAE(ByVal rutacn As String, ByVal unidad As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT O.IdOAE,O.Nombre, O.Detalle, O.Activo FROM OAE O,RelUnidadOAE R WHERE O.IdOAE >1 AND O.IdOAE = R.IdOAE AND R.IdUnidad=@unidad AND O.OAT='FALSE' ORDER BY O.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@unidad", unidad)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            ' Returning here skips the fallback query, so a failed first load yields an empty
            ' table rather than the Id 1 row.
            Return dt
        End Try
        ' When the unit has no matching OAE, the row with IdOAE 1 is loaded instead. The first
        ' query excludes Id 1, so the two results never mix: the table holds either the linked
        ' rows or that one row.
        If dt.Rows.Count < 1 Then
            cmd.CommandText = "SELECT O.IdOAE,O.Nombre, O.Detalle, O.Activo FROM OAE O WHERE O.IdOAE = 1 "
            Try
                cn.Open()
                ' The fallback query has no parameters, and clearing removes the @unidad left from
                ' the first query.
                cmd.Parameters.Clear()
                dt.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Return dt
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Uses the same two-step pattern as loadOAE, here for skills. It returns rows linked to the
    ''' unit through RelUnidadHabs with Mineduc equal to 1, excluding IdHabilidad 1, and returns the
    ''' IdHabilidad 1 row only when nothing matched.
    ''' </summary>
    Public Shared Function loadHabilidadesUnid(ByVal rutacn As String, ByVal unidad As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT O.IdHabilidad,O.Nombre, O.Activo FROM Habilidades O,RelUnidadHabs R WHERE O.IdHabilidad >1 AND O.IdHabilidad = R.IdHabilidad AND R.IdUnidad=@unidad and O.Mineduc=1 ORDER BY O.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@unidad", unidad)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Habilidades de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            ' A failure in the first query returns before the fallback, leaving the table empty.
            Return dt
        End Try
        If dt.Rows.Count < 1 Then
            ' The fallback ignores the Mineduc filter and the unit, so it returns the IdHabilidad
            ' 1 row whatever its flags.
            cmd.CommandText = "SELECT O.IdHabilidad,O.Nombre, O.Activo FROM Habilidades O WHERE O.IdHabilidad =1"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                dt.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Habilidades de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Return dt
            End Try
        End If


        Return dt
    End Function

    ''' <summary>
    ''' Collects OAE rows with OAT equal to '1' that are linked to any unit whose IdRel is idrel.
    ''' DISTINCT matters because the join yields one row per linked unit. For example, an objective
    ''' tied to units 5 and 7, both with IdRel 3, comes out of the join twice and is returned once.
    ''' </summary>
    Public Shared Function loadOAT(ByVal rutacn As String, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT O.IdOAE,O.Nombre, O.Detalle, O.Activo FROM OAE O,RelUnidadOAE R, Unidades U WHERE O.IdOAE >1 " & _
        " AND O.OAT='1' AND O.IdOAE=R.IdOAE AND R.IdUnidad =U.IdUnidad AND U.IdRel=@idrel " & _
                          "ORDER BY O.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje Transversales unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        ' There is no fallback here: when nothing matches or the query fails, the caller gets an
        ' empty table.
        Return dt
    End Function

    ''' <summary>
    ''' Returns active OAE rows linked to the unit, excluding IdOAE 1, sorted by name, with no
    ''' fallback row. Unlike loadOAE, the result has no Activo column, so code that switches between
    ''' the two must not read it.
    ''' </summary>
    Public Shared Function loadOAEAct(ByVal rutacn As String, ByVal unidad As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT O.IdOAE,O.Nombre, O.Detalle FROM OAE O,RelUnidadOAE R WHERE O.IdOAE >1 AND O.IdOAE = R.IdOAE AND R.IdUnidad=@unidad AND O.Activo='1' ORDER BY O.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@unidad", unidad)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function

    ''' <summary>
    ''' Differs from loadOAEAct in two ways callers can see: IdOAE 1 is returned if it is linked to
    ''' the unit and active, and rows are ordered by IdOAE instead of by name.
    ''' </summary>
    Public Shared Function loadOAEActTodos(ByVal rutacn As String, ByVal unidad As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT O.IdOAE,O.Nombre, O.Detalle FROM OAE O,RelUnidadOAE R WHERE O.IdOAE = R.IdOAE AND R.IdUnidad=@unidad AND O.Activo='1' ORDER BY O.IdOAE ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@unidad", unidad)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje según unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function

    ''' <summary>
    ''' Returns active units of the given IdRel except IdUnidad 1, with only the Id and name
    ''' columns. Unlike loadUnidadesActTodas, unit 1 is never included, and no fallback row is
    ''' added.
    ''' </summary>
    Public Shared Function loadUnidadesOATdisp(ByVal rutacn As String, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT U.IdUnidad,U.Nombre FROM Unidades U WHERE U.IdUnidad >1 AND U.IdRel=@idrel AND U.Activo='1' ORDER BY U.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje Transversales unidad en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function

    ''' <summary>
    ''' Returns units of the given IdRel that are linked to the OAE identified by oae. There is no
    ''' Activo filter, so inactive units appear too. Both parameters are added after the clear, and
    ''' the MySQL provider matches them by name, so their order does not matter.
    ''' </summary>
    Public Shared Function loadUnidadesOAT(ByVal rutacn As String, ByVal oae As Integer, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = " SELECT U.IdUnidad,U.Nombre,U.Numero,U.Semestre FROM Unidades U,RelUnidadOAE R, OAE O WHERE U.IdUnidad = R.IdUnidad AND O.IdOAE = R.IdOAE AND O.IdOAE=@oae AND U.IdRel=@idrel ORDER BY U.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            cmd.Parameters.AddWithValue("@idrel", idrel)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje Transversales en unidades en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function

    ''' <summary>
    ''' Walks from OAE to RelUnidadOAE to Unidades to RelEjesUnidades to Ejes to find objectives
    ''' reachable from the axis eje, skipping Id 1 for both the axis and the objective. There is no
    ''' DISTINCT, so an objective linked to two units of that axis is returned twice, once per path.
    ''' </summary>
    Public Shared Function loadOAEeje(ByVal rutacn As String, ByVal eje As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The filters sit in the ON clause of the last INNER JOIN. For inner joins this restricts
        ' rows the same way a WHERE clause would.
        cmd.CommandText = "SELECT O.IdOAE,O.Nombre,O.Detalle FROM " & _
            "OAE O INNER JOIN RelUnidadOAE R " & _
            "ON R.IdOAE =O.IdOAE " & _
            "INNER JOIN Unidades U " & _
            "ON U.IdUnidad = R.IdUnidad " & _
            "INNER JOIN RelEjesUnidades RE " & _
            "ON RE.IdUnidad = U.IdUnidad " & _
            "INNER JOIN Ejes E " & _
            "ON E.IdEje=RE.IdEje  AND E.IdEje >1 AND O.IdOAE>1 " & _
            "AND E.IdEje=@eje ORDER BY O.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Objetivos de Aprendizaje según eje en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function

    ''' <summary>
    ''' Returns indicators linked to the OAE through RelOAEIndicador, active or not, excluding
    ''' IdIndicador 1. If none are linked, the row with IdIndicador 1 is loaded instead, following
    ''' the same either-or pattern as loadOAE.
    ''' </summary>
    Public Shared Function loadIndicadores(ByVal rutacn As String, ByVal oae As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadoresEvaluacion I,RelOAEIndicador R WHERE I.IdIndicador >1 AND I.IdIndicador = R.IdIndicador AND R.IdOAE=@oae ORDER BY I.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OA en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            ' A failed first query returns the empty table without trying the fallback.
            Return dt
        End Try
        If dt.Rows.Count < 1 Then
            cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadoresEvaluacion I WHERE I.IdIndicador =1"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@oae", oae)
                dt.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OA en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Return dt
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Returns only active indicators of the OAE, excluding Id 1 and sorted by name. It returns an
    ''' empty table when nothing matches, because there is no fallback.
    ''' </summary>
    Public Shared Function loadIndicadoresAct(ByVal rutacn As String, ByVal oae As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadoresEvaluacion I,RelOAEIndicador R WHERE I.IdIndicador >1 AND I.IdIndicador = R.IdIndicador AND R.IdOAE=@oae AND I.Activo='1' ORDER BY I.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OA en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns active indicators of the OAE, including Id 1, sorted by Id, with DISTINCT collapsing
    ''' repeated RelOAEIndicador rows for the same pair. When none match, the IdIndicador 1 row is
    ''' loaded whatever its Activo value.
    ''' </summary>
    Public Shared Function loadIndicadoresActTodos(ByVal rutacn As String, ByVal oae As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT distinct I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadoresEvaluacion I,RelOAEIndicador R WHERE  I.IdIndicador = R.IdIndicador AND R.IdOAE=@oae AND I.Activo='1' ORDER BY I.IdIndicador ASC"
        Try
            cn.Open()

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            dt.Load(cmd.ExecuteReader)
            cn.Close()


            ' The fallback runs inside the outer Try with its own handler. Its failure shows its
            ' own message and is not caught again by the outer Catch.
            If dt.Rows.Count = 0 Then

                cmd.CommandText = "SELECT distinct I.IdIndicador,I.Nombre, I.Detalle, I.Activo FROM IndicadoresEvaluacion as I WHERE  I.IdIndicador = 1"
                Try
                    cn.Open()
                    cmd.Parameters.Clear()

                    dt.Load(cmd.ExecuteReader)
                    cn.Close()

                Catch ex As Exception
                    MsgBox("Se produjo un error al cargar Indicadores de Evaluación en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    cn.Close()

                End Try

            End If

        Catch ex As Exception
            ' Reached only when the first query fails. The fallback is skipped and dt is returned
            ' as it stands.
            MsgBox("Se produjo un error al cargar Indicadores de Evaluación según OA en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns active areas tied to the axis eje through RelEjesAreas, kept only when that axis is
    ''' listed for idrel in EjesEnRel. DISTINCT removes the repeats the joins produce, for instance
    ''' one per matching EjesEnRel row. If nothing qualifies, the area with IdArea 1 is loaded in
    ''' its place, without the Activo filter.
    ''' </summary>
    Public Shared Function loadAreasActTodos(ByVal rutacn As String, ByVal eje As Integer, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn

        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT Distinct A.IdArea,A.Nombre,A.Activo,A.Mineduc FROM Areas A INNER JOIN RelEjesAreas R ON A.IdArea=R.IdArea INNER JOIN Ejes E ON E.IdEje=R.IdEje INNER JOIN EjesEnRel ER ON ER.IdEje=E.IdEje WHERE ER.IdRel=@idrel AND E.IdEje=@eje AND A.Activo='1' ORDER BY A.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            cmd.Parameters.AddWithValue("@idrel", idrel)

            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Areas de el eje en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            ' Returning here skips the IdArea 1 fallback when an error occurs.
            Return dt
        End Try

        If dt.Rows.Count = 0 Then
            cmd.CommandText = "SELECT A.IdArea,A.Nombre,A.Activo,A.Mineduc FROM Areas A WHERE A.IdArea=1 ORDER BY A.Nombre ASC"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                dt.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Areas de el eje en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Return dt
            End Try
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Identical to loadAreasActTodos, except that areas must also have PME equal to 1. The
    ''' fallback to IdArea 1 checks neither PME nor Activo.
    ''' </summary>
    Public Shared Function loadAreasActTodosPME(ByVal rutacn As String, ByVal eje As Integer, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn

        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT Distinct A.IdArea,A.Nombre,A.Activo,A.Mineduc FROM Areas A INNER JOIN RelEjesAreas R ON A.IdArea=R.IdArea INNER JOIN Ejes E ON E.IdEje=R.IdEje INNER JOIN EjesEnRel ER ON ER.IdEje=E.IdEje WHERE ER.IdRel=@idrel AND E.IdEje=@eje and A.PME=1 AND A.Activo='1' ORDER BY A.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            cmd.Parameters.AddWithValue("@idrel", idrel)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Areas de el eje en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            Return dt
        End Try

        If dt.Rows.Count = 0 Then
            cmd.CommandText = "SELECT A.IdArea,A.Nombre,A.Activo,A.Mineduc FROM Areas A WHERE A.IdArea=1 ORDER BY A.Nombre ASC"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                dt.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Areas de el eje en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Return dt
            End Try
        End If
        Return dt
    End Function


    ''' <summary>
    ''' Returns active areas linked directly to the axis ideje through RelEjesAreas, with Nombre
    ''' aliased to Area and sorted by IdArea. This query filters by neither idrel nor PME, and it
    ''' returns an empty table when nothing matches.
    ''' </summary>
    Public Shared Function loadAreasActTodosPSU(ByVal rutacn As String, ByVal tipo As String, ByVal ideje As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT A.IdArea, A.Nombre AS Area, A.Activo " & _
                          "FROM Areas A INNER JOIN RelEjesAreas R ON A.IdArea = R.IdArea " & _
                          "WHERE R.IdEje = @eje  AND A.Activo='1' " & _
                          " ORDER BY IdArea ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas temáticas en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
        End Try


        Return dt
    End Function
    ''' <summary>
    ''' Reads from AreasPTU instead of Areas and aliases Visible as Activo, so the result has the
    ''' same IdArea, Area and Activo columns as loadAreasActTodosPSU.
    ''' </summary>
    Public Shared Function loadAreasTodosActivasPTU(ByVal rutacn As String, ByVal tipo As String, ByVal ideje As Integer) As DataTable

        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT IdArea, Nombre AS Area, Visible as Activo " & _
                          "FROM AreasPTU " & _
                          "WHERE IdEjes = @eje  AND Visible=1 " & _
                          " ORDER BY IdArea ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas temáticas en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
            cn.Close()
            ' On error, the second query is skipped and the table is returned empty.
            Return dt
        End Try

        ' This second load always runs, not only when the first returned no rows. The IdArea 1 row
        ' from AreasPTU is therefore added after the axis rows, whatever its Visible value or
        ' axis.
        cmd.CommandText = "SELECT DISTINCT IdArea, Nombre AS Area, Visible as Activo " & _
                      "FROM AreasPTU " & _
                      "WHERE IdArea = 1 " & _
                      "ORDER BY IdArea ASC"

        Try
            cn.Open()
            cmd.Parameters.Clear()
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            ' Failures of the second query are swallowed without a message, leaving the axis rows
            ' already loaded in dt.
            cn.Close()
        End Try


        Return dt
    End Function


End Class
