Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Partial Public Class ConexionDB

#Region "Objetos y funciones para los ejes, sub ejes y habilidades"

    ''' <summary>
    ''' Carga la lista de ejes, sub ejes y habilidades presentes en un conjunto
    ''' de pruebas determinado.
    ''' </summary>
    ''' <param name="rutacn">Cadena de conexión a la base de datos alcalde
    ''' recolectora de resultados.</param>
    ''' <param name="pruebas">Listado de pruebas presentes en el conjunto</param>

    Public Shared Function loadESHHistNEW(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String, ByVal multiasig As Boolean, ByVal idDBLocal As Integer, ByVal IdDBAlcalde As Integer) As DataTable
        ' Receives every row that the combined UNION query returns: the display name in ESH, the
        ' item id in Id, and Tipo as 1, 2 or 3 for axis, sub-axis and skill.
        Dim CargarESH As New DataTable
        ' The connection here does not use rutacn. rutacn is only handed to cargarPrueba and
        ' getInstitucional, and every table in the query below is written with an explicit
        ' database prefix built from the id arguments.
        cn.ConnectionString = "Data Source=servidor.example;Initial Catalog=galrilor_db42;User Id=<usuario>;Password=<password>;"
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim consulta As String = ""
        Dim count As Integer = 0
        ' Keeps the caller's value, because IdDBAlcalde is overwritten on every pass below. The
        ' saved value is what lets a later test switch back to the institutional database after an
        ' earlier test switched to the local one.
        Dim idDBInstitucional As Integer = IdDBAlcalde

        ' Each row of pruebas adds one block of SELECTs to consulta. All blocks run together as a
        ' single query after the loop.
        For Each prueba As DataRow In pruebas.Rows
            Dim JA As Estructuras.Prueba
            ' count advances once per row, so cargarPrueba gets positions 0, 1, 2 and so on,
            ' together with the whole pruebas table.
            JA = cargarPrueba(rutacn, count, pruebas, tipo)

            ' getInstitucional's result must convert with CInt. A non-numeric result throws here,
            ' and nothing in this method catches it.
            JA.IDInstitucional = CInt(getInstitucional(JA, rutacn))
            Dim IdBusqueda As Integer

            ' A positive institutional id means the axis and skill mapping is read from that id in
            ' the database given by the caller's IdDBAlcalde. Otherwise the test's own Id is
            ' looked up in the local database. For example, with IDInstitucional = 12,
            ' ESH.IdPrueba is matched against 12. With IDInstitucional = 0, it is matched against
            ' JA.Id.
            If JA.IDInstitucional > 0 Then
                IdBusqueda = JA.IDInstitucional
                IdDBAlcalde = idDBInstitucional
            Else
                IdBusqueda = JA.Id
                IdDBAlcalde = idDBLocal
            End If
            ' With multiasig set, each name is prefixed with its subject in parentheses. The
            ' exception is id 1, which keeps the plain name. For example, axis 5 named Algebra in
            ' subject Math appears as "(Math) Algebra".
            If multiasig Then
                ' The first test starts consulta without a leading UNION. Every later test appends
                ' the same three SELECTs prefixed by UNION. Apart from that, the two branches
                ' build identical text.
                If consulta.Length = 0 Then

                    ' Resultados has no ON clause. MySQL then treats the join as a cross join
                    ' filtered only by WHERE, so each mapping row repeats once per stored result
                    ' of the test. The outer DISTINCT collapses those repeats. A test with no rows
                    ' in Resultados contributes nothing.
                    consulta = "SELECT CASE ESH.IdEje WHEN 1 THEN E.Nombre ELSE CONCAT('(',A.Nombre,') ',E.Nombre) END AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                               "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                               "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                               "INNER JOIN galrilor_db" & IdDBAlcalde & ".Ejes E ON ER.IdEje = E.IdEje " &
                               "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                               "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"

                    ' Sub-axes are reached through their parent axis in RelEjesSubejes, so the
                    ' subject prefix is the one of the axis's subject-grade relation.
                    consulta &= " UNION SELECT CASE ESH.IdSubeje WHEN 1 THEN S.Nombre ELSE CONCAT('(',A.Nombre,') ',S.Nombre) END AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Ejes E ON ER.IdEje = E.IdEje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".RelEjesSubejes ES ON E.IdEje = ES.IdEje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Subejes S ON ES.IdSubeje = S.IdSubeje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"


                    ' Skills use HabsEnRel instead of EjesEnRel. The table alias ER is reused for
                    ' it.
                    consulta &= " UNION SELECT CASE ESH.IdHabilidad WHEN 1 THEN H.Nombre ELSE CONCAT('(',A.Nombre,') ',H.Nombre) END AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".HabsEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Habilidades H ON ER.IdHabilidad = H.IdHabilidad " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"

                Else
                    ' Same three SELECTs as the first-test branch, except that each is joined with
                    ' UNION to the earlier text.
                    consulta &= " UNION SELECT CASE ESH.IdEje WHEN 1 THEN E.Nombre ELSE CONCAT('(',A.Nombre,') ',E.Nombre) END AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Ejes E ON ER.IdEje = E.IdEje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"

                    consulta &= " UNION SELECT CASE ESH.IdSubeje WHEN 1 THEN S.Nombre ELSE CONCAT('(',A.Nombre,') ',S.Nombre) END AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Ejes E ON ER.IdEje = E.IdEje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".RelEjesSubejes ES ON E.IdEje = ES.IdEje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Subejes S ON ES.IdSubeje = S.IdSubeje " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"

                    consulta &= " UNION SELECT CASE ESH.IdHabilidad WHEN 1 THEN H.Nombre ELSE CONCAT('(',A.Nombre,') ',H.Nombre) END AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Asignaturas A INNER JOIN galrilor_db" & IdDBAlcalde & ".RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".HabsEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".Habilidades H ON ER.IdHabilidad = H.IdHabilidad " &
                                "INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                End If

            Else
                ' Without multiasig, names are taken directly from Ejes, Subejes and Habilidades,
                ' with no subject prefix and no subject-grade joins.
                If consulta.Length = 0 Then
                    ' This has the same cross join to Resultados as the multi-subject form. A test
                    ' is only included when it has at least one stored result.
                    consulta = "SELECT E.Nombre AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Ejes E INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                               "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                    consulta &= " UNION SELECT S.Nombre AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Subejes S INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                    consulta &= " UNION SELECT H.Nombre AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Habilidades H INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                Else
                    consulta &= " UNION SELECT E.Nombre AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Ejes E INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                    consulta &= " UNION SELECT S.Nombre AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Subejes S INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                    consulta &= " UNION SELECT H.Nombre AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM galrilor_db" & IdDBAlcalde & ".Habilidades H INNER JOIN galrilor_db" & IdDBAlcalde & ".EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN galrilor_db" & idDBLocal & ".Resultados" & tipo & " R WHERE ESH.IdPrueba=" & IdBusqueda & " AND R.IdPrueba = '" & JA.Id.ToString & "'"
                End If

            End If

            ' Must advance even though nothing else in the loop reads it, so the next cargarPrueba
            ' call receives the next row position.
            count += 1
        Next
        ' The UNIONs already drop duplicate rows. DISTINCT also covers the same item reached
        ' through several tests, and ordering by Tipo lists all axes first, then sub-axes, then
        ' skills, each group alphabetically. If pruebas is empty, consulta stays empty, so the
        ' subquery is empty and Fill throws.
        cmd.CommandText = "SELECT DISTINCT * FROM (" & consulta & ") U ORDER BY U.Tipo, U.ESH"
        da.SelectCommand = cmd
        Try
            ' Fill opens and closes the shared connection itself. On failure the message is shown,
            ' and the table comes back with whatever rows were read, possibly none.
            da.Fill(CargarESH)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes, subejes y habilidades evaluadas en el conjunto de pruebas seleccionado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")

        End Try

        Return CargarESH
    End Function


    ''' <summary>
    ''' Builds the same axis, sub-axis and skill list as loadESHHistNEW, but from the database in
    ''' rutacn only. Each test's ids are matched directly against the mapping table with no
    ''' institutional lookup, and the test ids are passed as parameters rather than written into the
    ''' SQL.
    ''' </summary>
    Public Shared Function loadESHHist(ByVal rutacn As String, ByVal pruebas As DataTable, ByVal tipo As String, ByVal multiasig As Boolean) As DataTable
        Dim CargarESH As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim consulta As String = ""
        ' The shared command may still hold parameters from an earlier call. Clearing here makes
        ' the numbering below start at @IdPrueba0.
        cmd.Parameters.Clear()

        For Each prueba As DataRow In pruebas.Rows
            ' The name is taken from the parameter count before adding, so the tests get
            ' @IdPrueba0, @IdPrueba1 and so on, in row order. This keeps each test's SELECTs bound
            ' to its own value.
            Dim nombreParam As String = "@IdPrueba" & cmd.Parameters.Count
            ' Every row of pruebas must have an "Id" column. Its value is sent as a string.
            cmd.Parameters.AddWithValue(nombreParam, prueba.Item("Id").ToString)
            ' multiasig only changes how names are labelled, prefixing the subject except for id
            ' 1. The rows selected for each test are decided the same way in both branches.
            If multiasig Then
                If consulta.Length = 0 Then

                    ' Here Resultados is joined on ESH.IdPrueba = R.IdPrueba, so the mapping rows
                    ' are those of the test itself. Again, a test without stored results adds
                    ' nothing.
                    consulta = "SELECT CASE ESH.IdEje WHEN 1 THEN E.Nombre ELSE CONCAT('(',A.Nombre,') ',E.Nombre) END AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                               "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                               "INNER JOIN EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                               "INNER JOIN Ejes E ON ER.IdEje = E.IdEje INNER JOIN EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                               "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam

                    consulta &= " UNION SELECT CASE ESH.IdSubeje WHEN 1 THEN S.Nombre ELSE CONCAT('(',A.Nombre,') ',S.Nombre) END AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN Ejes E ON ER.IdEje = E.IdEje INNER JOIN RelEjesSubejes ES ON E.IdEje = ES.IdEje " &
                                "INNER JOIN Subejes S ON ES.IdSubeje = S.IdSubeje " &
                                "INNER JOIN EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam

                    consulta &= " UNION SELECT CASE ESH.IdHabilidad WHEN 1 THEN H.Nombre ELSE CONCAT('(',A.Nombre,') ',H.Nombre) END AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN HabsEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN Habilidades H ON ER.IdHabilidad = H.IdHabilidad " &
                                "INNER JOIN EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam

                Else
                    ' Identical to the first-test text, joined with UNION and bound to this test's
                    ' own parameter name.
                    consulta &= " UNION SELECT CASE ESH.IdEje WHEN 1 THEN E.Nombre ELSE CONCAT('(',A.Nombre,') ',E.Nombre) END AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN Ejes E ON ER.IdEje = E.IdEje INNER JOIN EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam

                    consulta &= " UNION SELECT CASE ESH.IdSubeje WHEN 1 THEN S.Nombre ELSE CONCAT('(',A.Nombre,') ',S.Nombre) END AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN EjesEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN Ejes E ON ER.IdEje = E.IdEje INNER JOIN RelEjesSubejes ES ON E.IdEje = ES.IdEje " &
                                "INNER JOIN Subejes S ON ES.IdSubeje = S.IdSubeje " &
                                "INNER JOIN EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam

                    consulta &= " UNION SELECT CASE ESH.IdHabilidad WHEN 1 THEN H.Nombre ELSE CONCAT('(',A.Nombre,') ',H.Nombre) END AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM Asignaturas A INNER JOIN RelAsigGrad RA ON A.IdAsignatura = RA.IdAsignatura " &
                                "INNER JOIN HabsEnRel ER ON RA.IdRel = ER.IdRel " &
                                "INNER JOIN Habilidades H ON ER.IdHabilidad = H.IdHabilidad " &
                                "INNER JOIN EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                End If

            Else
                ' Plain names without the subject prefix. The first test again starts consulta
                ' without UNION.
                If consulta.Length = 0 Then
                    consulta = "SELECT E.Nombre AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM Ejes E INNER JOIN EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                    consulta &= " UNION SELECT S.Nombre AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM Subejes S INNER JOIN EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                    consulta &= " UNION SELECT H.Nombre AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM Habilidades H INNER JOIN EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                Else
                    ' Later tests append the same three SELECTs after a UNION.
                    consulta &= " UNION SELECT E.Nombre AS ESH, ESH.IdEje AS Id, CAST('1' AS SIGNED) AS Tipo " &
                                "FROM Ejes E INNER JOIN EjesHabs" & tipo & " ESH ON E.IdEje = ESH.IdEje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                    consulta &= " UNION SELECT S.Nombre AS ESH, ESH.IdSubeje AS Id, CAST('2' AS SIGNED) AS Tipo " &
                                "FROM Subejes S INNER JOIN EjesHabs" & tipo & " ESH ON S.IdSubeje = ESH.IdSubeje " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                    consulta &= " UNION SELECT H.Nombre AS ESH, ESH.IdHabilidad AS Id, CAST('3' AS SIGNED) AS Tipo " &
                                "FROM Habilidades H INNER JOIN EjesHabs" & tipo & " ESH ON H.IdHabilidad = ESH.IdHabilidad " &
                                "INNER JOIN Resultados" & tipo & " R ON ESH.IdPrueba = R.IdPrueba WHERE R.IdPrueba = " & nombreParam
                End If

            End If
        Next
        ' Every parameter added in the loop is referenced once in consulta, by three SELECTs each.
        ' Empty pruebas leaves an empty subquery, so Fill fails into the message below.
        cmd.CommandText = "SELECT DISTINCT * FROM (" & consulta & ") U ORDER BY U.Tipo, U.ESH"
        da.SelectCommand = cmd
        Try
            ' Fill manages the connection itself. Any error is shown, and the possibly empty table
            ' is still returned.
            da.Fill(CargarESH)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ejes, subejes y habilidades evaluadas en el conjunto de pruebas seleccionado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return CargarESH
    End Function

#End Region

End Class
