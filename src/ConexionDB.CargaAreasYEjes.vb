' Reads curriculum lookup data from a MySQL database: the subject of a unit, the axis (Eje) of an
' OAE, and lists of axes, subjects, areas and units, returned as scalars or DataTables. Every
' method points the class-level shared connection cn and command cmd at the connection string
' passed in, replaces the command text and parameters, runs the query and closes the connection.
' Because these objects are shared, calls running at the same time would overwrite each other's
' settings, and each call leaves cmd holding its own text and parameters. Errors are caught and
' shown in a message box, so callers get 0, "" or an empty or partial table instead of an
' exception. Most queries leave out the row with Id 1 using "> 1", and several axis and area
' loaders return only that row when their filtered query finds nothing.
Imports MySql.Data.MySqlClient, System.IO, System.Text, MySql.Data

Partial Public Class ConexionDB'(Base de datos)
    ' Identificar la asignatura de una unidad
    Public Shared Function unidad_asig(ByVal id As Integer, ByVal rutacn As String) As Integer
        ' Starts as "0" so that the CInt on the error path returns 0 when the query fails before a
        ' value is read.
        Dim resultado As String = "0"
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout is in seconds, so 999999 is about 11.5 days, which in practice means no
        ' limit.
        cmd.CommandTimeout = 999999
        Try
            ' Walks unit to relation to subject: the unit's IdRel picks the RelAsigGrad row, and
            ' that row's IdAsignatura is returned.
            cmd.CommandText = "SELECT A.IdAsignatura FROM Unidades U, RelAsigGrad R, Asignaturas A WHERE U.IdUnidad=@id AND U.IdRel=R.IdRel AND R.IdAsignatura=A.IdAsignatura"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' Opens only when closed, so a connection left open is reused instead of making Open
            ' throw.
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' ExecuteScalar returns the first column of the first row. When no unit matches it
            ' returns Nothing, so ToString throws, the catch shows the message, and the function
            ' returns 0.
            resultado = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            ' Closes before the modal message box, so the connection is not held open while the
            ' dialog waits.
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return CInt(resultado)
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        ' Converts the id text to an integer, e.g. "7" becomes 7.
        Return CInt(resultado)
    End Function

    ''' <summary>
    ''' Returns, as text, the IdEje linked to the OAE id through RelEjesOAE. It returns "" when the
    ''' query fails or no link exists, and only the first row when there are several.
    ''' </summary>
    Public Shared Function eje_oae(ByVal id As Integer, ByVal rutacn As String) As String
        Dim resultado As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT E.IdEje FROM Ejes E, RelEjesOAE R WHERE R.IdOAE=@id AND E.IdEje=R.IdEje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' With no matching link, ToString on the Nothing result throws, and the catch returns
            ' the initial "".
            resultado = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return resultado
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return resultado
    End Function

    ''' <summary>
    ''' Carga todos los ejes vinculados a una asignatura.
    ''' </summary>
    ''' <param name="rutacn">Ruta de la conexi&oacute;n con la base de datos.</param>
    ''' <param name="asig">Id de la asignatura.</param>
    ''' <returns>Tabla de datos</returns>
    Public Shared Function loadEjesAsig(ByVal rutacn As String, ByVal asig As Integer) As DataTable
        ' A fresh table on each call keeps rows from earlier calls from piling up.
        Dim tablaeje As DataTable = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Joins axes through EjesEnRel and RelAsigGrad to the subject. DISTINCT collapses an axis
        ' that is linked to several relations of the same subject. IdEje > 1 leaves out the Id 1
        ' row, which other loaders return only as a fallback.
        cmd.CommandText = "SELECT DISTINCT E.Nombre AS Eje, E.IdEje, E.Activo FROM  Ejes E INNER JOIN EjesEnRel ER  ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R  ON ER.IdRel = R.IdRel INNER JOIN Asignaturas A  ON R.IdAsignatura = A.IdAsignatura  WHERE  E.IdEje > 1 AND A.IdAsignatura = @asig ORDER BY  Eje ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@asig", asig)
        ' The data adapter opens a closed connection itself for Fill and closes it afterwards, so
        ' this method has no explicit Open or Close.
        da.SelectCommand = cmd
        Try
            da.Fill(tablaeje)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tablaeje
    End Function

    ''' <summary>
    ''' Carga los ejes activos relacionados con un curso
    ''' </summary>
    ''' <param name="rutacn">Ruta de la conexi&oacute;n con la base de datos</param>
    ''' <param name="idrel">Id del curso</param>
    ''' <returns>Tabla de datos</returns>
    Public Shared Function loadEjesRel(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Keeps only active axes of the relation (Activo compared as the text '1'), sorted by
        ' name. Only Nombre and IdEje are returned.
        cmd.CommandText = "SELECT DISTINCT E.Nombre, E.IdEje  FROM  Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje WHERE  E.IdEje > 1  AND ER.IdRel = @idrel AND E.Activo='1' ORDER BY Nombre ASC"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            ' Opens without checking, so cn must be closed on entry. An already open connection
            ' makes Open throw, and the method returns an empty table.
            cn.Open()
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Closes on failure so that the next loader's unconditional Open does not fail.
            cn.Close()
        End Try
        Return resultado
    End Function

    ' Cargar ejes que están relacionados a idrel (no importe su estado)
    Public Shared Function loadEjesRelT(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Same join as loadEjesRel but with no Activo filter. Activo is returned as a column so
        ' the caller can tell active axes from inactive ones.
        cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo  FROM  Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje WHERE  E.IdEje > 1  AND ER.IdRel = @idrel ORDER BY Nombre ASC"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    ' Cargar ejes que están relacionados a idrel y sean de currículo
    Public Shared Function loadEjesRelTCurr(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Keeps axes flagged Mineduc=1 and not PME, still leaving out Id 1.
        cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo  FROM  Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje WHERE E.Mineduc=1 and E.PME=0 AND E.idEje>1 and ER.IdRel = @idrel ORDER BY Nombre ASC"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' On error it returns at once, so the Id 1 fallback below is not attempted.
            Return resultado
        End Try
        ' When the relation has no matching axes, the table gets the single Id 1 row. For example,
        ' a relation with only diagnostic axes yields one row with IdEje 1.
        If resultado.Rows.Count = 0 Then
            ' Has the same three columns as the first query, so Load adds the row to the existing
            ' empty table's schema.
            cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo  FROM  Ejes E WHERE  E.IdEje = 1"
            Try
                ' Clearing drops the @idrel parameter, because this query has no placeholder.
                cmd.Parameters.Clear()
                cn.Open()
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return resultado
    End Function

    ' Cargar ejes que están relacionados a idrel y sean diagnósticos
    Public Shared Function loadEjesRelTDiag(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Diagnostic axes are those with Mineduc=0, whatever their PME flag. The fallback below
        ' behaves as in loadEjesRelTCurr.
        cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo  FROM  Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje WHERE E.Mineduc=0 AND E.idEje>1 and ER.IdRel = @idrel ORDER BY Nombre ASC"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return resultado
        End Try
        ' An empty result is replaced by the Id 1 axis, so a working database always gives at
        ' least one row.
        If resultado.Rows.Count = 0 Then
            cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo  FROM  Ejes E WHERE  E.IdEje = 1"
            Try
                cmd.Parameters.Clear()
                cn.Open()
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return resultado
    End Function
    ' Cargar el eje 1 y los ejes de una determinada relacion con Nivel
    Public Shared Function loadEjesIdrelActTodos(ByVal rutacn As String, ByVal idrel As Integer, Optional ByVal mineduc As Integer = 1, Optional ByVal pme As Integer = 0, Optional ByVal filtro As Boolean = False) As DataTable
        Dim resultado As New DataTable
        Dim orders As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' When filtro is False, mineduc and pme do not change the query.
        If filtro Then
            ' The integer is concatenated as digits, e.g. mineduc=0 gives " AND E.Mineduc= 0 ".
            orders = orders + " AND E.Mineduc= " & mineduc & " "
            If pme = 1 Then
                ' Assigns rather than appends, so with pme=1 the extra clause is only " AND
                ' E.PME=1 " and the Mineduc condition is dropped.
                orders = " AND E.PME=1 "
            End If
        End If
        ' AND binds tighter than OR, so the condition reads IdEje = 1 OR (IdRel = @idrel plus the
        ' extra clause). The Id 1 row passes whatever the filters are, but only when it has an
        ' EjesEnRel row, because of the inner join.
        cmd.CommandText = "SELECT DISTINCT E.IdEje, E.Nombre,E.Activo FROM  Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje WHERE  E.IdEje = 1  Or ER.IdRel = @idrel " & orders & " ORDER BY Nombre ASC"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Cursos de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Carga todas las asignaturas que tienen ejes vinculados
    ''' </summary>
    ''' <param name="rutacn">Ruta de la conexi&oacute;n con la base de datos.</param>
    ''' <returns>Tabla de datos de estructura Asignatura e IdAsignatura.</returns>
    Public Shared Function loadAsigEjes(ByVal rutacn As String) As DataTable
        Dim tablaeje As DataTable = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Lists subjects that have at least one non-PME axis other than Id 1, with each subject
        ' once, sorted by name.
        cmd.CommandText = "SELECT DISTINCT A.Nombre AS Asignatura, A.IdAsignatura FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE E.IdEje > 1 AND E.PME = '0' GROUP BY A.Nombre ,A.IdAsignatura ORDER BY Asignatura ASC"
        ' The query has no placeholders, so parameters left on cmd by an earlier call are not
        ' cleared here.
        da.SelectCommand = cmd
        Try
            da.Fill(tablaeje)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Asignaturas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tablaeje
    End Function

    ''' <summary>
    ''' Carga todas las asignaturas que se encuentran vinculadas a alguna habilidad
    ''' </summary>
    ''' <param name="rutacn">Conexión a la base de datos</param>
    ''' <returns>Tabla de datos que contiene las asignaturas en las que se encuentran vinculadas las Habilidades</returns>
    Public Shared Function loadAsigHab(ByVal rutacn As String) As DataTable
        Dim tablaeje As DataTable = New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Uses the same pattern as loadAsigEjes but for skills: Habilidades reach the subject
        ' through HabsEnRel and RelAsigGrad, and skill Id 1 is left out.
        cmd.CommandText = "SELECT DISTINCT A.Nombre AS Asignatura, A.IdAsignatura " & _
                    " From Habilidades H INNER Join HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER Join RelAsigGrad R ON HR.IdRel = R.IdRel INNER Join Asignaturas A ON R.IdAsignatura = A.IdAsignatura" & _
                    " WHERE H.IdHabilidad > 1 GROUP BY A.Nombre, A.IdAsignatura ORDER BY A.Nombre ASC"
        da.SelectCommand = cmd
        Try
            da.Fill(tablaeje)
        Catch ex As Exception
            MsgBox("Se produjo un Error al cargar Asignaturas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tablaeje
    End Function

    ''' <summary>
    ''' Carga todas las &Aacute;reas y su relaci&oacute;n con Eje
    ''' </summary>
    ''' <param name="rutacn">Ruta de la conexi&oacute;n con la base de datos.</param>
    ''' <returns>Tabla de datos</returns>
    Public Shared Function loadAreasAsig(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Selects areas whose own IdRel matches and joins each one to its axis through
        ' RelEjesAreas. There is no DISTINCT, so an area linked to two axes appears twice. Rows
        ' are grouped by axis name, then by area name.
        cmd.CommandText = "SELECT A.IdArea,A.Nombre,E.Nombre As Eje,A.Activo, E.IdEje FROM Areas A,RelEjesAreas R,Ejes E WHERE A.IdArea >1 AND A.IdRel = @idrel AND A.IdArea=R.IdArea AND R.IdEje = E.IdEje  ORDER BY E.Nombre,A.Nombre ASC"
        Try
            ' Opening before the parameters are set makes no difference, because parameters are
            ' read only when ExecuteReader runs.
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the areas of one axis, active or not, or only area Id 1 when the axis has none.
    ''' </summary>
    Public Shared Function loadAreasTodas(ByVal rutacn As String, ByVal ideje As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.IdArea,A.Nombre,A.Activo FROM Areas A, RelEjesAreas R WHERE A.IdArea=R.IdArea AND A.IdArea >1  AND R.IdEje = @ideje ORDER BY Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ideje", ideje)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' An error returns the empty table and skips the fallback.
            Return resultado
        End Try
        ' For example, an ideje with no linked areas ends up as a table with the single row
        ' IdArea=1.
        If resultado.Rows.Count < 1 Then
            ' Replaces the empty table, dropping the schema built by the first query before
            ' loading the fallback row.
            resultado = New DataTable
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            ' The fallback ignores ideje and reads area 1 directly, with no RelEjesAreas link
            ' needed.
            cmd.CommandText = "SELECT DISTINCT A.IdArea,A.Nombre,A.Activo FROM Areas A WHERE A.IdArea=1"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return resultado
    End Function


    ''' <summary>
    ''' Works like loadAreasTodas but keeps only areas flagged PME=1, and falls back to area 1 in
    ''' the same way.
    ''' </summary>
    Public Shared Function loadAreasPME(ByVal rutacn As String, ByVal ideje As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' PME areas of the axis other than Id 1, sorted by name.
        cmd.CommandText = "SELECT A.IdArea,A.Nombre,A.Activo FROM Areas A, RelEjesAreas R WHERE A.IdArea=R.IdArea AND A.IdArea >1 AND A.PME=1 AND R.IdEje = @ideje ORDER BY Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ideje", ideje)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return resultado
        End Try
        If resultado.Rows.Count < 1 Then
            resultado = New DataTable
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT DISTINCT A.IdArea,A.Nombre,A.Activo FROM Areas A WHERE A.IdArea=1"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the areas of an axis, or area 1 when the axis is Id 1 or lower or has no areas.
    ''' </summary>
    Public Shared Function loadAreasDiag(ByVal rutacn As String, ByVal ideje As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.IdArea,A.Nombre,A.Activo FROM Areas A, RelEjesAreas R WHERE A.IdArea=R.IdArea AND A.IdArea>1 and R.IdEje = @ideje ORDER BY Nombre ASC"
        ' For ideje of 1 or lower (e.g. the fallback axis 1), the first query is skipped, so the
        ' table stays empty and only area 1 is loaded below.
        If ideje > 1 Then
            Try
                cn.Open()
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ideje", ideje)
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                ' An error on the first query returns the empty table without attempting the
                ' fallback.
                Return resultado
            End Try
        End If
        If resultado.Rows.Count < 1 Then
            resultado = New DataTable
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            ' Unlike the other area fallbacks there is no DISTINCT here, so the row comes back as
            ' stored in Areas.
            cmd.CommandText = "SELECT A.IdArea,A.Nombre, A.Activo FROM Areas A WHERE A.IdArea=1 ORDER BY Nombre ASC"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                resultado.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return resultado
    End Function

    ' Cargar solo áreas activas
    Public Shared Function loadAreasAct(ByVal rutacn As String, ByVal ideje As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Active areas of the axis other than Id 1. There is no fallback, so an axis without
        ' active areas gives an empty table. The columns come in the order Nombre, IdArea.
        cmd.CommandText = "SELECT A.Nombre,A.IdArea FROM Areas A, RelEjesAreas R WHERE A.IdArea=R.IdArea AND A.IdArea >1 AND R.IdEje = @ideje AND A.Activo='1' ORDER BY Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ideje", ideje)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    Public Shared Function loadAreasActTodas(ByVal rutacn As String, ByVal ideje As Integer, Optional ByVal mineduc As Integer = 1, Optional ByVal pme As Integer = 0, Optional ByVal filtro As Boolean = False) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim orders As String = ""
        ' The PME filter always applies: pme=1 keeps PME areas, and any other value, e.g. 0 or 2,
        ' keeps non-PME areas.
        If pme = 1 Then
            orders = " AND A.PME=1 "
        Else
            orders = " AND A.PME=0 "
        End If
        ' There is no IdArea > 1 condition, so area 1 is returned when it is linked to the axis
        ' and active.
        cmd.CommandText = "SELECT DISTINCT A.IdArea, A.Nombre FROM Areas A, RelEjesAreas R WHERE A.IdArea=R.IdArea AND R.IdEje = @ideje AND A.Activo='1' " & orders & " ORDER BY Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ideje", ideje)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Áreas de los ejes existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    ' CARGAR TODAS LAS UNIDADES
    Public Shared Function loadUnidadesRel(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Returns the relation's units in every state except Id 1, with Numero given the column
        ' name N.
        cmd.CommandText = "SELECT IdUnidad,Nombre, Numero as 'N',Semestre,Activo FROM Unidades WHERE IdUnidad >1 AND IdRel = @idrel ORDER BY 'N°', Semestre, Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Unidades según idrel existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return resultado
    End Function

    ' CARGAR SOLO ACTIVAS
    Public Shared Function loadUnidadesAct(ByVal rutacn As String, ByVal idrel As Integer) As DataTable
        Dim resultado As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Returns only active units, with aliases setting the column names callers receive, e.g.
        ' Numero comes back as N° and Descripcion as Descripción. Rows are sorted by unit name.
        cmd.CommandText = "SELECT U.IdUnidad,U.Nombre, U.Numero as 'N°', U.Semestre, U.Descripcion as 'Descripción', Proposito as 'Propósito' FROM Unidades U WHERE U.IdUnidad >1 AND U.IdRel = @idrel AND U.Activo='1' ORDER BY U.Nombre ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            resultado.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Unidades según idrel existentes en la base de datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Closes on failure so later loaders that call Open unconditionally do not throw.
            cn.Close()
        End Try
        Return resultado
    End Function

End Class
