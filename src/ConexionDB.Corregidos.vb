' Builds DataTables of courses and tests that already have result rows, filtered by grade and by a
' subject relation or essay id, for the evaluation type named by tipo. Every function reuses the
' class-wide cn, cmd and da objects: it points cn at the given connection string, writes a
' tipo-specific SELECT into cmd, and lets da.Fill run it. Because these objects are shared, calls
' must not overlap, and each function that adds parameters clears them before and after so the
' next call starts clean. On error a message box is shown and the DataTable is still returned,
' empty or partly filled.
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography

Partial Public Class ConexionDB

#Region "Variable globales BDTalnevio"

#End Region

    'FUNCIONES DE LA MALLA CURRICULAR

#Region "Funciones para llenar DatatGridVies para Escribir en Archivo Texto"

    ''' <summary>
    ''' Lists the distinct courses of a grade that have corrected results for the given relation or
    ''' essay. Only institutional tests (Institucional&lt;&gt;0) count here, and each course name is
    ''' prefixed with the client's company name, e.g. a company "X" and course "4A" yield
    ''' "X-&gt;4A". Every row also carries the client number in a Cliente column.
    ''' </summary>
    Public Shared Function LoadCursosCorregidosAlcalde(rutacn As String, IdGrado As Integer, IdAsig As Integer, tipo As String, cliente As Long) As DataTable
        'Se crea un nuevo DataTable que almacenara los datos
        Dim DT As New DataTable
        ' The company name is looked up once and passed to SQL as the @NombreEmpresa parameter, so
        ' it is never spliced into the query text.
        Dim NombreEmpresa As String = ""
        NombreEmpresa = NombreCliente(CStr(cliente))

        'utilizamos la conexion establecida
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is in seconds, so 999999 is roughly 11.5 days, which in practice means
        ' queries are not cut off.
        cmd.CommandTimeout = 999999
        ' cmd is shared across the class, so earlier parameters are removed first; otherwise a
        ' second AddWithValue for @NombreEmpresa would duplicate the name.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@NombreEmpresa", NombreEmpresa)

        'definimos la consulta SQL de donde se obtendra la informacion
        Select Case tipo
            Case "Curr"
                ' The inner join to the results table keeps only courses whose tests have at least
                ' one result row, and DISTINCT collapses the one row per result back to one per
                ' course. With IdGrado 5, IdAsig 12 and cliente 7, the filter reads Cursos.IdGrado
                ' = '5'AND PruebasCurr.IdRel = '12', and each row gets '7' as Cliente.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasCurr ON PruebasCurr.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosCurr ON PruebasCurr.IdPrueba = ResultadosCurr.IdPrueba WHERE PruebasCurr.Institucional<>0 and Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasCurr.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasCurr.Activo = '1'"
            Case "Diag"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasDiag ON PruebasDiag.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosDiag ON PruebasDiag.IdPrueba = ResultadosDiag.IdPrueba WHERE PruebasDiag.Institucional<>0 and Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasDiag.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasDiag.Activo = '1'"
            Case "SIMCE"
                ' SIMCE tests hang off an essay rather than a relation, so the join goes through
                ' DistEnsayosSIMCE, and IdAsig is matched against PruebasSIMCE.IdEnsayo.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosSIMCE ON DistEnsayosSIMCE.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasSIMCE ON PruebasSIMCE.IdEnsayo = DistEnsayosSIMCE.IdEnsayo INNER JOIN ResultadosSIMCE ON PruebasSIMCE.IdPrueba = ResultadosSIMCE.IdPrueba WHERE PruebasSIMCE.Institucional<>0 and Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasSIMCE.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasSIMCE.Activo = '1'"
            Case "PSU"
                ' Unlike the other cases, PSU filters only by essay id and not by grade, so
                ' IdGrado has no effect here.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPSU ON DistEnsayosPSU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPSU ON PruebasPSU.IdEnsayo = DistEnsayosPSU.IdEnsayo INNER JOIN ResultadosPSU ON PruebasPSU.IdPrueba = ResultadosPSU.IdPrueba WHERE PruebasPSU.Institucional<>0 and PruebasPSU.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPSU.Activo = '1'"
            Case "PME"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasPME ON PruebasPME.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosPME ON PruebasPME.IdPrueba = ResultadosPME.IdPrueba WHERE PruebasPME.Institucional<>0 and Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasPME.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPME.Activo = '1'"
            Case "Libre"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, CONCAT( @NombreEmpresa, '->',Cursos.Nombre) AS Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasLibre ON PruebasLibre.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosLibre ON PruebasLibre.IdPrueba = ResultadosLibre.IdPrueba WHERE PruebasLibre.Institucional<>0 and Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasLibre.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasLibre.Activo = '1'"
        End Select

        ' Fill opens the connection when it is closed and closes it again when done, so no
        ' explicit Open or Close is needed.
        da.SelectCommand = cmd
        Try
            da.Fill(DT)
        Catch ex As Exception 'capturamos el error en caso de haberlo
            ' ErrorToString returns the message of the error the Catch just set. The function then
            ' carries on and returns whatever rows were loaded.
            MsgBox(" Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        ' Removes @NombreEmpresa so later calls that build their SQL on the same shared cmd do not
        ' carry it along.
        cmd.Parameters.Clear()

        Return DT
    End Function

    ''' <summary>
    ''' Follows the same course query as LoadCursosCorregidosAlcalde but without the institutional
    ''' filter or the company prefix on the name. It also adds the Universitario and PTU types. All
    ''' values are embedded in the SQL text, and no parameters are added or cleared.
    ''' </summary>
    Public Shared Function LoadCursosCorregidos(rutacn As String, IdGrado As Integer, IdAsig As Integer, tipo As String, cliente As Long) As DataTable
        'Se crea un nuevo DataTable que almacenara los datos
        Dim DT As New DataTable

        'utilizamos la conexion establecida
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'definimos la consulta SQL de donde se obtendra la informacion
        Select Case tipo
            Case "Curr"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasCurr ON PruebasCurr.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosCurr ON PruebasCurr.IdPrueba = ResultadosCurr.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasCurr.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasCurr.Activo = '1'"
            Case "Diag"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasDiag ON PruebasDiag.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosDiag ON PruebasDiag.IdPrueba = ResultadosDiag.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasDiag.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasDiag.Activo = '1'"
            Case "Universitario"
                ' University results are reached from the other side: from each result's student
                ' through RelAlumCur to that student's course. Only IdAsig filters the rows, so
                ' grade and the Activo flags are not checked.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM PruebasUniversitario inner join ResultadosUniversitario on ResultadosUniversitario.IdPrueba=PruebasUniversitario.IdPrueba inner join RelAlumCur on RelAlumCur.IdAlumno=ResultadosUniversitario.IdAlumno inner join Cursos on Cursos.IdCurso = RelAlumCur.IdCurso where PruebasUniversitario.IdRel = '" + IdAsig.ToString() + "'"

            Case "SIMCE"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosSIMCE ON DistEnsayosSIMCE.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasSIMCE ON PruebasSIMCE.IdEnsayo = DistEnsayosSIMCE.IdEnsayo INNER JOIN ResultadosSIMCE ON PruebasSIMCE.IdPrueba = ResultadosSIMCE.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasSIMCE.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasSIMCE.Activo = '1'"
            Case "PSU"
                ' As in the Alcalde variant, PSU and PTU select by essay id alone, so IdGrado is
                ' ignored for these two types.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPSU ON DistEnsayosPSU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPSU ON PruebasPSU.IdEnsayo = DistEnsayosPSU.IdEnsayo INNER JOIN ResultadosPSU ON PruebasPSU.IdPrueba = ResultadosPSU.IdPrueba WHERE PruebasPSU.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPSU.Activo = '1'"
            Case "PTU"
                ' PTU has the same shape as PSU but uses its own DistEnsayosPTU, PruebasPTU and
                ' ResultadosPTU tables.
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPTU ON DistEnsayosPTU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPTU ON PruebasPTU.IdEnsayo = DistEnsayosPTU.IdEnsayo INNER JOIN ResultadosPTU ON PruebasPTU.IdPrueba = ResultadosPTU.IdPrueba WHERE PruebasPTU.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPTU.Activo = '1'"

            Case "PME"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasPME ON PruebasPME.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosPME ON PruebasPME.IdPrueba = ResultadosPME.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasPME.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPME.Activo = '1'"
            Case "Libre"
                cmd.CommandText = "SELECT DISTINCT Cursos.IdCurso, Cursos.Nombre, '" + CStr(cliente) + "' as 'Cliente' FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasLibre ON PruebasLibre.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosLibre ON PruebasLibre.IdPrueba = ResultadosLibre.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasLibre.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasLibre.Activo = '1'"
        End Select

        ' The adapter reuses the shared command, which now holds this call's CommandText and
        ' connection.
        da.SelectCommand = cmd
        Try
            da.Fill(DT)
        Catch ex As Exception 'capturamos el error en caso de haberlo
            MsgBox(" Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Returns the distinct tests (Nombre, Fecha, IdPrueba) of a grade and relation or essay that
    ''' have at least one result row. It is the test-level counterpart of LoadCursosCorregidos.
    ''' IdAsig is a Long here but is inserted into the SQL as text in the same way.
    ''' </summary>
    Public Shared Function LoadPruebasCorregidos(rutacn As String, IdGrado As Integer, IdAsig As Long, tipo As String) As DataTable
        'Se crea un nuevo DataTable que almacenara los datos
        Dim DT As New DataTable

        'utilizamos la conexion establecida
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        'definimos la consulta SQL de donde se obtendra la informacion
        Select Case tipo
            Case "Curr"
                cmd.CommandText = "SELECT DISTINCT PruebasCurr.Nombre, PruebasCurr.Fecha, PruebasCurr.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasCurr ON PruebasCurr.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosCurr ON PruebasCurr.IdPrueba = ResultadosCurr.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasCurr.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasCurr.Activo = '1'"
            Case "Diag"
                cmd.CommandText = "SELECT DISTINCT PruebasDiag.Nombre, PruebasDiag.Fecha, PruebasDiag.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasDiag ON PruebasDiag.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosDiag ON PruebasDiag.IdPrueba = ResultadosDiag.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasDiag.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasDiag.Activo = '1'"
            Case "Universitario"
                ' Here university tests are joined through RelAsigGrad and filtered by grade and
                ' the Activo flags, unlike the university case of LoadCursosCorregidos.
                cmd.CommandText = "SELECT DISTINCT PruebasUniversitario.Nombre, PruebasUniversitario.Fecha, PruebasUniversitario.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasUniversitario ON PruebasUniversitario.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosUniversitario ON PruebasUniversitario.IdPrueba = ResultadosUniversitario.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasUniversitario.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasUniversitario.Activo = '1'"
            Case "SIMCE"
                ' For SIMCE, IdAsig is the essay id, and a test is listed if its essay is
                ' distributed to a relation of the given grade.
                cmd.CommandText = "SELECT DISTINCT PruebasSIMCE.Nombre, PruebasSIMCE.Fecha, PruebasSIMCE.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosSIMCE ON DistEnsayosSIMCE.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasSIMCE ON PruebasSIMCE.IdEnsayo = DistEnsayosSIMCE.IdEnsayo INNER JOIN ResultadosSIMCE ON PruebasSIMCE.IdPrueba = ResultadosSIMCE.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasSIMCE.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasSIMCE.Activo = '1'"
            Case "PSU"
                cmd.CommandText = "SELECT DISTINCT PruebasPSU.Nombre,  PruebasPSU.Fecha,  PruebasPSU.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPSU ON DistEnsayosPSU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPSU ON PruebasPSU.IdEnsayo = DistEnsayosPSU.IdEnsayo INNER JOIN ResultadosPSU ON PruebasPSU.IdPrueba = ResultadosPSU.IdPrueba WHERE PruebasPSU.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPSU.Activo = '1'"
            Case "PTU"
                ' PTU and PSU list every active test of the essay that has results, regardless of
                ' IdGrado.
                cmd.CommandText = "SELECT DISTINCT PruebasPTU.Nombre,  PruebasPTU.Fecha,  PruebasPTU.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPTU ON DistEnsayosPTU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPTU ON PruebasPTU.IdEnsayo = DistEnsayosPTU.IdEnsayo INNER JOIN ResultadosPTU ON PruebasPTU.IdPrueba = ResultadosPTU.IdPrueba WHERE PruebasPTU.IdEnsayo = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPTU.Activo = '1'"
            Case "PME"
                ' Every case returns the columns in the same order (Nombre, Fecha, IdPrueba), so
                ' callers can read the table without knowing which tipo produced it.
                cmd.CommandText = "SELECT DISTINCT PruebasPME.Nombre, PruebasPME.Fecha, PruebasPME.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasPME ON PruebasPME.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosPME ON PruebasPME.IdPrueba = ResultadosPME.IdPrueba WHERE  Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasPME.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasPME.Activo = '1'"
            Case "Libre"
                cmd.CommandText = "SELECT DISTINCT PruebasLibre.Nombre, PruebasLibre.Fecha, PruebasLibre.IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasLibre ON PruebasLibre.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosLibre ON PruebasLibre.IdPrueba = ResultadosLibre.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString() + "'AND PruebasLibre.IdRel = '" + IdAsig.ToString() + "' AND Cursos.Activo = '1' AND PruebasLibre.Activo = '1'"
        End Select

        ' Fill runs whichever CommandText the Select Case left on the shared command.
        da.SelectCommand = cmd
        Try
            da.Fill(DT)
        Catch ex As Exception 'capturamos el error en caso de haberlo
            MsgBox(" Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try

        Return DT
    End Function

    ''' <summary>
    ''' Fetches the name, date and id of a single test by its IdPrueba, with no check for results.
    ''' Only Curr, Diag, SIMCE, PSU, PME and Libre have a query here.
    ''' </summary>
    Public Shared Function LoadInfoPrueba(rutacn As String, tipo As String, id As String) As DataTable
        'Se crea un nuevo DataTable que almacenara los datos
        Dim DT As New DataTable

        'utilizamos la conexion establecida
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        ' The id goes in as the @id parameter. Because it is a String, the value is bound as text
        ' and compared by MySQL against IdPrueba.
        cmd.Parameters.AddWithValue("@id", id)

        'definimos la consulta SQL de donde se obtendra la informacion
        Select Case tipo
            Case "Curr"
                ' IdPrueba is matched exactly, so the table normally has zero or one row. It is
                ' empty when the id does not exist in that tipo's table.
                cmd.CommandText = "SELECT PruebasCurr.Nombre, PruebasCurr.Fecha, PruebasCurr.IdPrueba FROM PruebasCurr WHERE PruebasCurr.IdPrueba = @id"
            Case "Diag"
                cmd.CommandText = "SELECT PruebasDiag.Nombre, PruebasDiag.Fecha, PruebasDiag.IdPrueba FROM PruebasDiag WHERE PruebasDiag.IdPrueba = @id"
            Case "SIMCE"
                cmd.CommandText = "SELECT PruebasSIMCE.Nombre, PruebasSIMCE.Fecha, PruebasSIMCE.IdPrueba FROM PruebasSIMCE WHERE PruebasSIMCE.IdPrueba = @id"
            Case "PSU"
                cmd.CommandText = "SELECT PruebasPSU.Nombre,  PruebasPSU.Fecha,  PruebasPSU.IdPrueba FROM PruebasPSU WHERE PruebasPSU.IdPrueba = @id"
            Case "PME"
                cmd.CommandText = "SELECT PruebasPME.Nombre, PruebasPME.Fecha, PruebasPME.IdPrueba FROM PruebasPME WHERE  PruebasPME.IdPrueba = @id"
            Case "Libre"
                cmd.CommandText = "SELECT PruebasLibre.Nombre, PruebasLibre.Fecha, PruebasLibre.IdPrueba FROM PruebasLibre WHERE PruebasLibre.IdPrueba = @id"
        End Select

        ' The same shared adapter and command are used as in the list functions, so this call
        ' overwrites their CommandText.
        da.SelectCommand = cmd
        Try
            da.Fill(DT)
        Catch ex As Exception 'capturamos el error en caso de haberlo
            MsgBox(" Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        ' Drops @id from the shared command so it does not linger into the next query built on
        ' cmd.
        cmd.Parameters.Clear()

        Return DT
    End Function

#End Region


End Class
