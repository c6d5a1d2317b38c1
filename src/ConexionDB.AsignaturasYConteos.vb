' Counting and lookup queries for tests, questions, units, grades and subjects, all run through
' the class's shared connection `cn` and command `cmd`. Every method first points `cmd` at `cn`
' and sets the connection string from `rutacn`. It then replaces the command text and parameters,
' opens the connection, reads a scalar or loads a `DataTable`, and closes the connection. Because
' the connection and command are shared, each call overwrites what the previous one left. Errors
' are shown to the user in a message box rather than thrown, so callers receive the default value
' (0 or an empty or partly filled table).
Imports MySql.Data.MySqlClient
Imports System.Management
Partial Public Class ConexionDB
    'FUNCIONES OK
    Public Shared Function nPregsPrueba(alt As Boolean, idrel As Integer, nalt As Integer, tipoPrueba As String, rutacn As String, Optional dtu As DataTable = Nothing) As Integer
        ' Stays 0 on early return, empty filter or any error, so callers cannot tell "no
        ' questions" apart from a failed query.
        Dim total As Integer = 0
        ' Holds the values bound to `@f0`, `@f1`, and so on. Each value's position in this list is
        ' the numeric suffix of its parameter name.
        Dim valores As New List(Of Object)
        ' The connection and command are shared fields, so they are fully reconfigured here on
        ' every call instead of being assumed from a previous one.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Relation ids below 1 are treated as "nothing selected" and return 0 without touching the
        ' database.
        If idrel < 1 Then
            Return total
        End If
        Select Case tipoPrueba
            Case "Curr" 'necesito idrel, nalt
                Dim filtro = " TC.IdUnidad IN ("
                ' Each row adds a placeholder named after the current list size before its value
                ' is appended, so names and values stay aligned. For example, units 5 and 9 yield
                ' `@f0`→5 and `@f1`→9.
                For Each dr As DataRow In dtu.Rows 'Crear string con filtro
                    filtro &= " @f" & valores.Count & ","
                    valores.Add(dr("Unidad"))
                Next
                ' An empty unit table would produce an invalid `IN ()` clause, so the method
                ' returns 0 instead of querying.
                If valores.Count = 0 Then Return total
                ' Drops the trailing comma. For example, " TC.IdUnidad IN ( @f0, @f1," becomes "
                ' TC.IdUnidad IN ( @f0, @f1", and the next line closes it to " TC.IdUnidad IN (
                ' @f0, @f1) ".
                filtro = filtro.TrimEnd(",")
                filtro &= ") "
                ' Counts questions flagged `Curr=1` in this relation that are linked through
                ' `RelPreguntaCurr` to any of the selected units. The filter is concatenated last
                ' so it closes the WHERE clause.
                cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, PreguntaBaseEnTipo T, RelPreguntaCurr TC WHERE TC.IdPregunta = P.IdPregunta AND T.IdPregunta = P.IdPregunta and T.Curr=1 AND P.Idrel=@idrel AND " & filtro
            Case "Diag"
                cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, PreguntaBaseEnTipo T WHERE T.IdPregunta = P.IdPregunta and T.Diag=1 AND P.Idrel=@idrel "
            Case "SIMCE" 'necesito idrel, nalt
                ' For SIMCE, the result of `idrel_ensayo` is pasted directly into the `IN (...)`
                ' list. This query text does not reference `@idrel`.
                Dim mirel = idrel_ensayo(idrel, rutacn)
                cmd.CommandText = "SELECT COUNT(*) FROM PreguntasBase P, PreguntaBaseEnTipo T  WHERE T.IdPregunta = P.IdPregunta AND T.Curr=1  AND P.IdRel IN (" & mirel & ")"
            Case "PSU"
                ' PSU counts questions flagged `Diag=1` from every relation listed under the test
                ' `idrel` in `DistEnsayosPSU`. When a table is passed, only questions tied through
                ' `RelPreguntaDiag` to its `IdEje` values are counted.
                If Not dtu Is Nothing Then
                    Dim filtro = " TD.IdEje IN ("
                    For Each dr As DataRow In dtu.Rows 'Crear string con filtro
                        filtro &= " @f" & valores.Count & ","
                        valores.Add(dr("IdEje"))
                    Next
                    ' As in the "Curr" branch, an empty axis table returns 0 rather than building
                    ' an empty `IN` list.
                    If valores.Count = 0 Then Return total
                    filtro = filtro.TrimEnd(",")
                    filtro &= ") "
                    cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, DistEnsayosPSU D, PreguntaBaseEnTipo T, RelPreguntaDiag TD WHERE TD.IdPregunta = P.IdPregunta AND T.IdPregunta = P.IdPregunta and T.Diag = 1 and P.IdRel=D.IdRel AND D.IdEnsayo =@idrel And " & filtro
                Else
                    cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, DistEnsayosPSU D, PreguntaBaseEnTipo T WHERE T.IdPregunta = P.IdPregunta and T.Diag = 1 and P.IdRel=D.IdRel AND D.IdEnsayo =@idrel "
                End If
            Case "PSUMini"
                ' Same count as unfiltered PSU, also keyed on `D.IdEnsayo`, but this branch never
                ' applies an axis filter.
                cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, DistEnsayosPSU D, PreguntaBaseEnTipo T WHERE T.IdPregunta = P.IdPregunta and T.Diag=1 and P.IdRel=D.IdRel AND D.IdEnsayo =@idrel"
            Case "PME" 'necesito idrel y nalt
                ' Counts questions flagged `PME=1` that belong directly to the relation.
                cmd.CommandText = "SELECT COUNT(P.IdPregunta) FROM PreguntasBase P, PreguntaBaseEnTipo T WHERE T.IdPregunta = P.IdPregunta and T.PME=1 and P.IdRel=@idrel"
        End Select
        Try
            ' Clears parameters left on the shared command by whatever method ran before.
            cmd.Parameters.Clear()
            ' Rebinds `@f0`…`@fN` in list order, matching the placeholders written into the filter
            ' above.
            For i As Integer = 0 To valores.Count - 1
                cmd.Parameters.AddWithValue("@f" & i, valores(i))
            Next
            ' Appending works because every query text built above ends in a WHERE condition, so
            ' the extra `AND` extends it. In "Curr" and "PSU" it lands after the `IN (...)` list.
            If alt Then
                cmd.CommandText &= " AND P.NAlt=@nalt "
                cmd.Parameters.AddWithValue("@nalt", nalt)
            End If
            ' `@idrel` is bound for every type, including those whose text does not use it.
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            ' `COUNT` is converted implicitly to `Integer` on assignment.
            total = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un Error al buscar preguntas disponibles. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return total
    End Function
    ''' <summary>
    ''' Counts active tests of a given type for relation `idrel`. Each type reads its own table
    ''' (`PruebasCurr`, `PruebasDiag`, `PruebasUniversitario`, `PruebasBase`, `PruebasLibre`). Only
    ''' "Curr" uses `dtu`, reading its `Unidad` column.
    ''' </summary>
    Public Shared Function nPruebas(idrel As Integer, tipoPrueba As String, rutacn As String, Optional dtu As DataTable = Nothing) As Integer
        Dim total As Integer = 0
        Dim valores As New List(Of Object)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Select Case tipoPrueba
            Case "Curr"
                ' Without a unit table, every active curricular test of the relation is counted.
                If dtu Is Nothing Then
                    cmd.CommandText = "SELECT COUNT(*) FROM PruebasCurr WHERE Idrel=@idrel and Activo=1"
                Else
                    ' Placeholder names follow the same index scheme as in `nPregsPrueba`, e.g.
                    ' two units give " U.IdUnidad IN ( @f0, @f1) ".
                    Dim filtro = " U.IdUnidad IN ("
                    For Each dr As DataRow In dtu.Rows 'Crear string con filtro
                        filtro &= " @f" & valores.Count & ","
                        valores.Add(dr("Unidad"))
                    Next
                    ' An empty unit table returns 0 without running an `IN ()` query.
                    If valores.Count = 0 Then Return total
                    filtro = filtro.TrimEnd(",")
                    filtro &= ") "
                    ' Counts relation tests whose id appears among active tests linked in
                    ' `UnidadesPruebasCurr` to any chosen unit. A test linked to several chosen
                    ' units is still counted once, because the outer query counts `PruebasCurr`
                    ' rows.
                    cmd.CommandText = "Select DISTINCT COUNT(*) FROM PruebasCurr P WHERE Idrel=@idrel And IdPrueba In (Select U.IdPrueba FROM  UnidadesPruebasCurr U,PruebasCurr P WHERE Activo=1 and U.IdPrueba =P.IdPrueba And " & filtro & ")"
                End If
            Case "Diag"
                cmd.CommandText = "Select COUNT(*) FROM PruebasDiag WHERE Idrel=@idrel and Activo=1"
            Case "Universitario"
                cmd.CommandText = "Select COUNT(*) FROM PruebasUniversitario WHERE Idrel=@idrel and Activo=1"
            Case "Base"
                cmd.CommandText = "Select COUNT(*) FROM PruebasBase WHERE Idrel=@idrel and Activo=1"
            Case "Libre"
                cmd.CommandText = "Select COUNT(*) FROM PruebasLibre WHERE Idrel=@idrel and Activo=1"
            Case Else
        End Select
        Try
            cmd.Parameters.Clear()
            For i As Integer = 0 To valores.Count - 1
                cmd.Parameters.AddWithValue("@f" & i, valores(i))
            Next
            ' Bound after the filter values; named parameters make the binding order irrelevant.
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            total = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un Error al buscar total de pruebas disponibles. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return total
    End Function
    ''' <summary>
    ''' Returns the units attached to one curricular test as a single-column table. Its column name
    ''' `Unidad` is the one `nPregsPrueba` and `nPruebas` read from `dtu`, so the result can be
    ''' passed to them directly.
    ''' </summary>
    Public Shared Function unidadesPruebaCurr(idprueba As Integer, rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The alias renames `IdUnidad` to `Unidad` so the table fits the filter builders above.
        cmd.CommandText = "SELECT IdUnidad As Unidad FROM UnidadesPruebasCurr WHERE IdPrueba=@idprueba"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idprueba", idprueba)
        Try
            ' Spins until the shared connection reports `Closed`, so `Open` is only called on a
            ' connection that is not already in use.
            While cn.State <> ConnectionState.Closed
            End While
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Unidades de prueba curricular. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns two tables of units (`Nombre`, `IdUnidad`) for relation `asig`. When `oae` is 0,
    ''' table 0 holds every unit and table 1 stays empty. Otherwise table 0 holds the units not yet
    ''' linked to that OAE in `RelUnidadOAE`, and table 1 holds those already linked.
    ''' </summary>
    Public Shared Function loadUnidadesDisp(rutacn As String, oae As Integer, asig As Integer) As DataSet
        Dim ds As New DataSet
        ' Both tables are created up front, so callers can index `Tables(1)` even in the `oae = 0`
        ' branch, where it stays empty.
        ds.Tables.Add()
        ds.Tables.Add()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' An `oae` of 0 means no OAE is selected, so no split is made.
        If oae = 0 Then
            cmd.CommandText = "SELECT Nombre, IdUnidad FROM Unidades WHERE IdRel=@asig"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        Else
            ' Units of the relation with no `RelUnidadOAE` row for this OAE, ordered by id to
            ' match the second list.
            cmd.CommandText = "SELECT U.Nombre, U.IdUnidad FROM Unidades U WHERE U.IdUnidad NOT IN (SELECT R.IdUnidad FROM RelUnidadOAE R WHERE R.IdOAE=@oae) AND U.IdRel=@asig ORDER BY U.IdUnidad ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
            ' The complement of the previous query: same relation, same ordering, but only units
            ' already linked to the OAE. Together the two lists cover every unit of `asig` exactly
            ' once.
            cmd.CommandText = "SELECT U.Nombre, U.IdUnidad FROM Unidades U WHERE U.IdUnidad IN (SELECT R.IdUnidad FROM RelUnidadOAE R WHERE R.IdOAE=@oae) AND U.IdRel=@asig ORDER BY U.IdUnidad ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(1).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Lists grade names with their relation ids for every grade of the same subject as relation
    ''' `asig`. It uses the same two-table layout as `loadUnidadesDisp`. When `habilidad` is
    ''' nonzero, grades are split into those without and those with a `HabsEnRel` row for that
    ''' skill.
    ''' </summary>
    Public Shared Function loadgradosDispHabilidad(rutacn As String, habilidad As Integer, asig As Integer) As DataSet
        Dim ds As New DataSet
        ds.Tables.Add()
        ds.Tables.Add()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If habilidad = 0 Then
            ' The subquery looks up the subject of relation `asig`, so the result spans all grades
            ' of that subject, not only the grade of `asig`.
            cmd.CommandText = "select G.Nombre, R.Idrel from Grados G, RelAsigGrad R where R.IdAsignatura = (select IdAsignatura from  RelAsigGrad where IdRel=@asig) and R.IdGrado=G.IdGrado"
            cmd.Parameters.Clear() : cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar Grados de la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        Else
            ' Same relation list, excluding relations already linked to the skill. The next query
            ' returns exactly those excluded relations.
            cmd.CommandText = "SELECT G.Nombre, R.Idrel FROM Grados G, RelAsigGrad R WHERE R.Idrel NOT IN (SELECT M.Idrel FROM HabsEnRel M WHERE M.IdHabilidad=@hab) AND R.IdAsignatura = (select IdAsignatura from  RelAsigGrad where IdRel=@asig) and R.IdGrado=G.IdGrado"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", habilidad)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
            cmd.CommandText = "Select G.Nombre, R.Idrel FROM Grados G, RelAsigGrad R WHERE R.Idrel IN (SELECT M.Idrel FROM HabsEnRel M WHERE M.IdHabilidad=@hab) AND R.IdAsignatura = (select IdAsignatura from  RelAsigGrad where IdRel=@asig) and R.IdGrado=G.IdGrado"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", habilidad)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(1).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un Error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Same shape as `loadUnidadesDisp`, but the split is by links to skill `habilidad` in
    ''' `RelUnidadHabs`. Table 0 holds unlinked units (or all units when `habilidad` is 0), and
    ''' table 1 holds linked ones.
    ''' </summary>
    Public Shared Function loadUnidadesDispHabilidad(rutacn As String, habilidad As Integer, asig As Integer) As DataSet
        Dim ds As New DataSet
        ds.Tables.Add()
        ds.Tables.Add()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If habilidad = 0 Then
            cmd.CommandText = "SELECT Nombre, IdUnidad FROM Unidades WHERE IdRel=@asig"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        Else
            cmd.CommandText = "SELECT U.Nombre, U.IdUnidad FROM Unidades U WHERE U.IdUnidad NOT IN (SELECT R.IdUnidad FROM RelUnidadHabs R WHERE R.IdHabilidad=@hab) AND U.IdRel=@asig ORDER BY U.IdUnidad ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", habilidad)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(0).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
            ' Complement of the previous query; both are ordered by `IdUnidad` so the two lists
            ' read consistently.
            cmd.CommandText = "SELECT U.Nombre, U.IdUnidad FROM Unidades U WHERE U.IdUnidad IN (SELECT R.IdUnidad FROM RelUnidadHabs R WHERE R.IdHabilidad=@hab) AND U.IdRel=@asig ORDER BY U.IdUnidad ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", habilidad)
            cmd.Parameters.AddWithValue("@asig", asig)
            Try
                While cn.State <> ConnectionState.Closed
                End While
                cn.Open()
                ds.Tables(1).Load(cmd.ExecuteReader())
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar unidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return ds
    End Function
    ''' <summary>
    ''' Counts `PruebaOnline` rows for a test. Both the test id and the type string must match,
    ''' since ids alone are compared per type here.
    ''' </summary>
    Public Shared Function totalPruebasOnline(idprueba As Integer, tipo As String, rutacn As String) As Integer
        Dim total As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT COUNT(IdPruebaOnline) FROM PruebaOnline WHERE IdPrueba=@idprueba AND TipoPrueba=@tipo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idprueba", idprueba)
        cmd.Parameters.AddWithValue("@tipo", tipo)
        Try
            While cn.State <> ConnectionState.Closed
            End While
            cn.Open()
            total = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al buscar el total de pruebas online. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return total
    End Function
    ''' <summary>
    ''' Loads name and id of every active subject, unfiltered.
    ''' </summary>
    Public Shared Function loadAsig(rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdAsignatura FROM Asignaturas WHERE Activo=1"
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Loads the grades of subject `idasig` with both `IdGrado` and the `IdRel` that pairs the
    ''' grade with the subject, ordered by grade id.
    ''' </summary>
    Public Shared Function loadGrads(rutacn As String, idasig As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT G.Nombre,G.IdGrado, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE R.IdAsignatura =@idasig ORDER BY G.IdGrado ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idasig", idasig)
        Try
            While cn.State <> ConnectionState.Closed
            End While
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar grados existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    Public Shared Function loadAsigOtras(rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Same as `loadAsig`, but only subjects with an id above 15.
        cmd.CommandText = "SELECT Nombre, IdAsignatura FROM Asignaturas WHERE Activo=1 AND IdAsignatura>15"
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    Public Shared Function loadGradsOtros(rutacn As String, idasig As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Like `loadGrads`, but only grades with an id above 12, and without the `IdGrado` column.
        cmd.CommandText = "SELECT G.Nombre, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado WHERE R.IdAsignatura =@idasig AND G.IdGrado>12 ORDER BY G.IdGrado ASC "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idasig", idasig)
        Try
            While cn.State <> ConnectionState.Closed
            End While
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar grados existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Resolves a subject and grade pair to its `RelAsigGrad` relation id. If no row matches,
    ''' `ExecuteScalar` yields `Nothing`, which converts to 0, the same value returned on error.
    ''' </summary>
    Public Shared Function loadIdrel(rutacn As String, asig As Integer, grado As Integer) As Integer
        Dim idrel As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdAsignatura=@asig AND IdGrado=@grado"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@asig", asig)
        cmd.Parameters.AddWithValue("@grado", grado)
        Try
            cn.Open()
            idrel = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idrel
    End Function
    ''' <summary>
    ''' The inverse lookup of `loadIdrel`: gives the subject id of relation `idrel`. It returns 0
    ''' when no row matches or the query fails.
    ''' </summary>
    Public Shared Function loadIdAsig(idrel As Integer, rutacn As String) As Integer
        Dim idasig As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdAsignatura FROM RelAsigGrad WHERE IdRel=@idrel "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            idasig = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idasig
    End Function
End Class
