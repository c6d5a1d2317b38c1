' Loads the active exams of one exam family from MySQL into a DataTable by choosing one of many
' fixed SELECT statements. The tipo string picks the source table, and any tipo not named falls to
' the PSU tables, where tipopr picks a subset. The logged and admin arguments decide whether rows
' are limited by owner and privacy. For the families keyed by IdRel, idrel narrows the rows. The
' query text is settled first, then a single open, read and close runs inside a Try, and the
' DataTable is returned whether or not the read succeeded.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB


    ''' <summary>
    ''' The columns of the returned table depend on tipo, so callers must read it by the column
    ''' names of the branch taken. Test returns the fewest columns; SIMCE, PTU and PSU carry
    ''' IdEnsayo in place of IdRel; PTU and PSU carry Anno and PregME in place of Des and PregC. If
    ''' the caller omits idrel, the IdRel-filtered families are matched against IdRel = 0.
    ''' </summary>
    Public Shared Function loadPruebas(ByVal rutacn As String, ByVal tipo As String, ByVal logged As Integer, ByVal admin As Boolean, ByVal tipopr As Integer, Optional ByVal unidad As DataTable = Nothing, Optional ByVal idrel As Integer = 0) As DataTable
        Dim mysqlconnection As New MySqlConnection
        Dim mysqlcommand As New MySqlCommand
        Dim mysqldataadapter As New MySqlDataAdapter
        Dim dt As New DataTable

        ' Nothing connects yet. Opening waits for the Try block, so a bad connection string is
        ' reported through the same message box as a failed query.
        mysqlconnection.ConnectionString = rutacn
        mysqlcommand.Connection = mysqlconnection
        ' MySqlCommand reads CommandTimeout in seconds, and this value lets long listings run well
        ' past the driver's default limit.
        mysqlcommand.CommandTimeout = 999999
        ' The list starts empty, and only the non-admin logged-in branch adds a parameter. Every
        ' other query in this method has no placeholders at all.
        mysqlcommand.Parameters.Clear()

        ' A logged value of 0 selects queries with no IdProfesor or Priv condition, so private
        ' exams of every professor are listed. Any nonzero value goes to the Else branch, where
        ' admin decides the filter.
        If logged = 0 Then
            If tipo = "Curr" Then
                ' Only Curr uses DISTINCT. The integer idrel is concatenated into the text, so
                ' idrel = 12 yields "P.IdRel=12". IdBase is always the text '0'. Each CASE maps 0
                ' to 'NO' or 'Desde Pauta' and any other value to 'SI' or 'Base Preg'.
                mysqlcommand.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasCurr P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
            ElseIf tipo = "Diag" Then
                ' The column list is the same as Curr without DISTINCT, and only the source table
                ' differs.
                mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasDiag P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
            ElseIf tipo = "Universitario" Then
                ' The query has the same shape as Diag but reads PruebasUniversitario.
                mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasUniversitario P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
            ElseIf tipo = "Base" Then
                ' The Base table supplies fewer fields, so constants stand in for them. Formas is
                ' 1, the numeric fields are 0, and the texts are fixed, which gives the result the
                ' same column names as Curr and Diag.
                mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, 1 as Formas, 0 as NotaMin, 0 as P4, 0 as P7, P.IdProfesor, 0 as Des, P.Priv, P.PregC,P.NAlt, 0 as BasePreg,0 as AplicableWeb, '0' As 'IdBase', 'Pauta' AS 'Origen','NO' AS 'Aplicable Web', 'NO' AS 'Institucional' FROM PruebasBase P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
            ElseIf tipo = "PME" Then
                ' The comma join with P.IdEnsayo=E.IdEnsayo in WHERE acts as an inner join, so an
                ' exam with no matching EnsayosPME row is left out. There is no IdRel condition,
                ' so idrel has no effect. The result gains an extra 'Ensayo' column.
                mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', E.Nombre as 'Ensayo' FROM PruebasPME P, EnsayosPME E WHERE P.IdEnsayo=E.IdEnsayo and P.Activo = '1' )  ORDER BY Fecha DESC"
            ElseIf tipo = "Libre" Then
                ' Libre has no outer parentheses and fixes Origen to 'Desde Pauta' whatever
                ' BasePreg holds. Its alias is spelled 'Idbase', which differs in case from the
                ' other branches.
                mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC, P.NAlt,P.BasePreg, P.AplicableWeb , '0' AS 'Idbase','Desde Pauta' As 'Origen', CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasLibre P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & "  ORDER BY Fecha DESC"
            ElseIf tipo = "SIMCE" Then
                ' SIMCE returns IdEnsayo and 'Tipo ensayo' and has no Des column. The inner join
                ' drops exams without a matching EnsayosSIMCE row, and idrel is not used.
                mysqlcommand.CommandText = "(Select P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Priv, P.PregC, E.Nombre As 'Tipo ensayo', P.NAlt,P.BasePreg, P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasSIMCE P INNER JOIN EnsayosSIMCE E On P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1')  ORDER BY Fecha DESC"
            ElseIf tipo = "Test" Then
                ' Concatenating tipo here can only produce PruebasTest, because this branch runs
                ' only when tipo is "Test". The column set is narrower: no IdRel, IdProfesor,
                ' NAlt, BasePreg, AplicableWeb, IdBase, Origen or 'Aplicable Web'.
                mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.Formas, P.NotaMin, P.P4, P.P7, P.Des, P.Priv, P.PregC,  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM Pruebas" & tipo & " P  WHERE P.Activo = '1'  ORDER BY Fecha DESC"
            ElseIf tipo = "PTU" Then
                ' PTU joins EnsayosPTU and returns Anno and PregME instead of Des and PregC. Exams
                ' without a matching EnsayosPTU row are dropped, and idrel is not used.
                mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPTU P INNER JOIN EnsayosPTU E ON P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1' )  ORDER BY Fecha DESC"
            Else
                ' A tipo not matched above is read from PruebasPSU joined to EnsayosPSU, and
                ' tipopr picks the subset. 1 gives all active rows, 2 gives only PregME = '0', and
                ' 3 gives only PregME > '0'. Any other tipopr leaves the query text unset.
                Select Case tipopr
                    Case 1
                        ' Case 1 applies no condition on PregME, so it returns every active PSU
                        ' exam that has a matching EnsayosPSU row.
                        mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1' )  ORDER BY Fecha DESC"
                    Case 2
                        mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME = '0' AND P.Activo = '1' )  ORDER BY Fecha DESC"
                    Case 3
                        mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME > '0' AND P.Activo = '1' ) ORDER BY Fecha DESC"
                End Select
            End If
        Else
            ' Administrators see every active exam regardless of Priv or owner. These queries
            ' match the logged = 0 ones text for text.
            If admin Then
                ' In the admin branch the logged value matters only by being nonzero. No @logged
                ' parameter is added, so the owner is never checked.
                If tipo = "Curr" Then
                    mysqlcommand.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasCurr P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Diag" Then
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasDiag P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Universitario" Then
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasUniversitario P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Base" Then
                    ' As in the logged = 0 branch, constants fill the fields that PruebasBase does
                    ' not return.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, 1 as Formas, 0 as NotaMin, 0 as P4,0 as P7, P.IdProfesor,0 as Des, P.Priv, P.PregC,P.NAlt,0 as BasePreg,0 as AplicableWeb, '0' As 'IdBase', 'Pauta' AS 'Origen','NO' AS 'Aplicable Web','NO' AS 'Institucional' FROM PruebasBase P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "PME" Then
                    ' The comma join means an exam without a matching EnsayosPME row is not
                    ' listed, even for administrators.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', E.Nombre as 'Ensayo' FROM PruebasPME P, EnsayosPME E WHERE P.IdEnsayo=E.IdEnsayo and P.Activo = '1' )  ORDER BY Fecha DESC"
                ElseIf tipo = "Libre" Then
                    mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC, P.NAlt,P.BasePreg, P.AplicableWeb , '0' AS 'Idbase','Desde Pauta' As 'Origen', CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasLibre P WHERE P.Activo = '1' AND P.IdRel=" & idrel.ToString() & "  ORDER BY Fecha DESC"
                ElseIf tipo = "SIMCE" Then
                    mysqlcommand.CommandText = "(Select P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Priv, P.PregC, E.Nombre As 'Tipo ensayo', P.NAlt,P.BasePreg, P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasSIMCE P INNER JOIN EnsayosSIMCE E On P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1')  ORDER BY Fecha DESC"
                ElseIf tipo = "Test" Then
                    ' The text is the same as the logged = 0 Test query, with the same narrow
                    ' column set.
                    mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.Formas, P.NotaMin, P.P4, P.P7, P.Des, P.Priv, P.PregC,  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM Pruebas" & tipo & " P  WHERE P.Activo = '1'  ORDER BY Fecha DESC"
                ElseIf tipo = "PTU" Then
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPTU P INNER JOIN EnsayosPTU E ON P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1' )  ORDER BY Fecha DESC"
                Else
                    ' An unmatched tipo reaches the PSU tables here too, with the same three
                    ' tipopr subsets. Any other tipopr leaves CommandText empty, and the execution
                    ' in the Try then fails.
                    Select Case tipopr
                        Case 1
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.Activo = '1' )  ORDER BY Fecha DESC"
                        Case 2
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME = '0' AND P.Activo = '1' )  ORDER BY Fecha DESC"
                        Case 3
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.PregME > '0' AND P.Activo = '1' ) ORDER BY Fecha DESC"
                    End Select
                End If
            Else
                ' A logged-in user who is not an administrator sees public rows (Priv = '0') and
                ' only their own private rows (Priv = '1' with IdProfesor equal to the logged
                ' value). Every family except Test gets this rule.
                If tipo = "Curr" Then
                    ' Trace with logged = 5 and idrel = 3: a public row owned by 7 is kept, a
                    ' private row owned by 5 is kept, and a private row owned by 7 is excluded.
                    ' Every kept row must also have Activo = '1' and IdRel = 3.
                    mysqlcommand.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasCurr P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Diag" Then
                    ' The same visibility rule and IdRel filter as Curr apply, without DISTINCT.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasDiag P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and  P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Universitario" Then
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasUniversitario P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and  P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "Base" Then
                    ' The privacy test uses the stored IdProfesor and Priv, while the other Base
                    ' fields are still constants.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, 1 as Formas, 0 as NotaMin, 0 as P4, 0 as P7, P.IdProfesor, 0 as Des, P.Priv, P.PregC,P.NAlt,0 as BasePreg,0 as AplicableWeb, '0' As 'IdBase', 'Pauta' AS 'Origen', 'NO' AS 'Aplicable Web', 'NO' AS 'Institucional' FROM PruebasBase P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and  P.Activo = '1' AND P.IdRel=" & idrel.ToString() & " )  ORDER BY Fecha DESC"
                ElseIf tipo = "PME" Then
                    ' The parenthesized OR binds before the following ANDs, so the join condition
                    ' and Activo hold for both the owner case and the public case.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', E.Nombre as 'Ensayo' FROM PruebasPME P, EnsayosPME E WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.IdEnsayo=E.IdEnsayo and P.Activo = '1' )  ORDER BY Fecha DESC"
                ElseIf tipo = "Libre" Then
                    ' Libre combines the privacy rule with the IdRel filter and keeps its fixed
                    ' 'Desde Pauta' origin.
                    mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC, P.NAlt,P.BasePreg, P.AplicableWeb , '0' AS 'Idbase','Desde Pauta' As 'Origen', CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasLibre P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1' AND P.IdRel=" & idrel.ToString() & "  ORDER BY Fecha DESC"
                ElseIf tipo = "SIMCE" Then
                    ' SIMCE applies the privacy rule together with the join and the Activo check.
                    ' idrel is not used.
                    mysqlcommand.CommandText = "(Select P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Priv, P.PregC, E.Nombre As 'Tipo ensayo', P.NAlt,P.BasePreg, P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasSIMCE P INNER JOIN EnsayosSIMCE E On P.IdEnsayo = E.IdEnsayo WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1')  ORDER BY Fecha DESC"
                ElseIf tipo = "Test" Then
                    ' This query has no IdProfesor or Priv condition and no @logged placeholder,
                    ' so the rows match those an administrator gets.
                    mysqlcommand.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.Formas, P.NotaMin, P.P4, P.P7, P.Des, P.Priv, P.PregC,  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM Pruebas" & tipo & " P  WHERE P.Activo = '1'  ORDER BY Fecha DESC"
                ElseIf tipo = "PTU" Then
                    ' PTU applies the privacy rule before the Activo check, and the inner join to
                    ' EnsayosPTU still drops unmatched exams.
                    mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPTU P INNER JOIN EnsayosPTU E ON P.IdEnsayo = E.IdEnsayo WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1' )  ORDER BY Fecha DESC"
                Else
                    ' Unmatched tipo values reach PSU with the privacy rule added, and the tipopr
                    ' numbering is the same as in the other two branches.
                    Select Case tipopr
                        Case 1
                            ' Case 1 limits only by visibility and Activo, with no PregME
                            ' condition.
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1' )  ORDER BY Fecha DESC"
                        Case 2
                            ' Privacy and PregME combine with AND. A public exam with PregME = 0
                            ' appears here, and a private one owned by someone else does not.
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.PregME = '0' AND P.Activo = '1' )  ORDER BY Fecha DESC"
                        Case 3
                            ' For example, a public exam with PregME = 2 is listed for tipopr 3
                            ' but not for tipopr 2, and a private one owned by another professor
                            ' is not listed for either.
                            mysqlcommand.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.PregME > '0' AND P.Activo = '1' ) ORDER BY Fecha DESC"
                    End Select
                End If
                ' The parameter is bound only after the text has been chosen, so the user id
                ' reaches the server as a value rather than as query text. Clearing first leaves
                ' @logged as the only parameter.
                mysqlcommand.Parameters.Clear()
                ' AddWithValue takes its type from the Integer argument.
                mysqlcommand.Parameters.AddWithValue("@logged", logged)
            End If
        End If

        ' Open, ExecuteReader and Load all sit inside the Try, so a connection error, a bad query
        ' or an empty CommandText ends in the same handler.
        Try
            ' Opening happens only here, after the command is fully prepared, so the connection is
            ' held just for the read.
            mysqlconnection.Open()
            ' Load builds the DataTable's columns from the reader's schema, so the table takes on
            ' the columns of whichever SELECT was chosen, including the CASE aliases.
            dt.Load(mysqlcommand.ExecuteReader)
            ' Closing the connection also ends the reader, which is never closed on its own.
            mysqlconnection.Close()

        Catch ex As Exception
            ' ErrorToString() with no argument takes its text from the Visual Basic Err object,
            ' not from ex. The message box is modal and halts this call until the user dismisses
            ' it.
            MsgBox("Se produjo un error al cargar las pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' This Close is also reached when Open itself failed, and closing an unopened
            ' connection does not throw.
            mysqlconnection.Close()
        End Try
        ' The same DataTable is returned on both paths. After a failure in Open or ExecuteReader
        ' it has no columns and no rows, so apart from the message box a caller sees the same
        ' thing as an empty result.
        Return dt
    End Function

End Class
