' Reads test headers, the courses an online test is assigned to, and the lookup lists (teachers,
' grades, subjects, SIMCE/PSU/PTU essays) used to fill catalog choices, each returned as a
' DataTable. Every function writes rutacn into cn's connection string, points cmd at cn and
' replaces cmd's text and parameters, so they all share the class-level cn, cmd and da, and one
' call must finish before the next starts. The test type string picks the source table, often by
' being appended to "Pruebas". Failures are not raised: a critical message box shows
' ErrorToString() and the function returns whatever the DataTable holds, usually nothing.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

#Region "LOAD"

    ''' <summary>
    ''' Returns the header row of one test from the table picked by tipo, or an empty table after an
    ''' error message. Column sets differ by tipo. SIMCE, PTU and the default branch return IdEnsayo
    ''' and 'Tipo ensayo' instead of IdRel and Des. PTU and the default branch also give Anno and
    ''' PregME instead of PregC. "Test" returns only twelve columns. Tables that have PregA give it last.
    ''' </summary>
    Public Shared Function loadPrueba(ByVal rutacn As String, ByVal tipo As String, ByVal ID As String) As DataTable
        ' dt is created before anything can fail, so on error the caller gets an empty table
        ' rather than Nothing.
        Dim dt As New DataTable()
        ' The connection string is reassigned on every call, so each call can target a different
        ' database, and it has to be set before cn.Open below.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout counts seconds, so 999999 lets a query run for about eleven and a half
        ' days before the provider gives up.
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        ' Any tipo not matched below, including "PSU" or a misspelling, falls to the final Else
        ' and reads PruebasPSU.
        If tipo = "Curr" Then
            ' Curr, PME, Libre, TP, PTU, Base and the default branch emit IdBase as the text '0',
            ' while Diag, Universitario and SIMCE emit a numeric 0, so the loaded column's data
            ' type depends on tipo.
            cmd.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA FROM PruebasCurr P WHERE P.IdPrueba=@IdPrueba )"
        ElseIf tipo = "Diag" Then
            cmd.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb,0 As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA  FROM PruebasDiag P where P.IdPrueba=@IdPrueba)"
        ElseIf tipo = "Universitario" Then
            cmd.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb,0 As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA  FROM PruebasUniversitario P where P.IdPrueba=@IdPrueba)"
        ElseIf tipo = "PME" Then
            cmd.CommandText = "(SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA FROM PruebasPME P where P.IdPrueba=@IdPrueba)"
        ElseIf tipo = "Libre" Then
            ' Libre fixes Origen as 'Desde Pauta' instead of deriving it from BasePreg, and its
            ' table name is built from tipo, giving PruebasLibre.
            cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC, P.NAlt, P.BasePreg, P.AplicableWeb , '0' AS 'Idbase','Desde Pauta' As 'Origen', CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA   FROM Pruebas" & tipo & " P WHERE P.IdPrueba=@IdPrueba ORDER BY P.Fecha"
        ElseIf tipo = "SIMCE" Then
            ' The inner join means a test whose IdEnsayo has no EnsayosSIMCE row comes back as an
            ' empty table rather than with a null 'Tipo ensayo'.
            cmd.CommandText = "Select P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Priv, P.PregC, E.Nombre As 'Tipo ensayo', P.NAlt, P.BasePreg, P.AplicableWeb, 0 AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA  FROM PruebasSIMCE P INNER JOIN EnsayosSIMCE E On P.IdEnsayo = E.IdEnsayo WHERE P.IdPrueba=@IdPrueba"

        ElseIf tipo = "Test" Then
            cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.Formas, P.NotaMin, P.P4, P.P7, P.Des, P.Priv, P.PregC,  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA  FROM Pruebas" & tipo & " P WHERE P.IdPrueba=@IdPrueba"

        ElseIf tipo = "PTU" Then
                cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPTU P INNER JOIN EnsayosPTU E ON P.IdEnsayo = E.IdEnsayo WHERE P.IdPrueba=@IdPrueba"
        ElseIf tipo = "TP" Then
            ' TP returns IDTP_Mod in the position where other branches return IdRel or IdEnsayo.
            cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IDTP_Mod, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC, P.NAlt, P.BasePreg, P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen', CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional', P.PregA FROM PruebasTP P WHERE P.IdPrueba=@IdPrueba"
        ElseIf tipo = "Base" Then
            ' Base fixes Formas at 1 and the grading and web fields at 0 or 'NO', so the result
            ' has the same column names as Curr apart from PregA.
            cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdRel, 1 as Formas, 0 as NotaMin, 0 as P4, 0 as P7, P.IdProfesor, 0 as Des, P.Priv, P.PregC, P.NAlt, 0 as BasePreg, 0 as AplicableWeb, '0' As 'IdBase', 'Pauta' AS 'Origen', 'NO' AS 'Aplicable Web', 'NO' AS 'Institucional' FROM PruebasBase P WHERE P.IdPrueba=@IdPrueba"
        Else
                ' Same shape as the PTU branch, reading PruebasPSU and EnsayosPSU instead.
                cmd.CommandText = "SELECT P.Nombre, P.Fecha, P.IdPrueba, P.IdEnsayo, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Anno, P.Priv, P.PregME, E.Nombre AS 'Tipo ensayo',P.NAlt,P.BasePreg,P.AplicableWeb, '0' AS 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web',  CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasPSU P INNER JOIN EnsayosPSU E ON P.IdEnsayo = E.IdEnsayo WHERE P.IdPrueba=@IdPrueba"
        End If
        cmd.Parameters.Clear()
        ' ID is passed as a string parameter and left for MySQL to compare against IdPrueba;
        ' unlike tipo, it never becomes part of the SQL text.
        cmd.Parameters.AddWithValue("@IdPrueba", ID)
        Try
            cn.Open()
            ' This function opens and closes cn itself and reads through ExecuteReader;
            ' DataTable.Load consumes the reader to its end.
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            ' ErrorToString() with no argument gives the message of the current VB Err object,
            ' which the Catch sets from ex; closing afterwards lets the next call open cn again.
            MsgBox("Se produjo un error al cargar las pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        ' After an error dt may be empty, or partly filled if the failure happened during Load.
        Return dt
    End Function

    ''' <summary>
    ''' Lists the courses one online version of a test has been assigned to, one row per
    ''' CursoPruebaOnline entry, with release, results and correction dates, form, duration and four
    ''' flags shown as SI/NO. The comma joins filtered in WHERE act as inner joins, so an assignment
    ''' whose course is missing from Cursos is left out.
    ''' </summary>
    Public Shared Function loadPruebasOnline(ByVal rutacn As String, ByVal tipo As String, ByVal idprueba As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.IdPruebaOnline, CP.IdCurso,C.Nombre AS Curso ,CP.FechaLiberacion as 'Fecha Liberacion', CP.FechaResultados AS 'Fecha Resultados', CP.Forma,CP.TiempoDuracion As 'Tiempo Duracion', CP.FechaCorreccion AS 'Fecha Correccion', CASE CP.MuestraResultados WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Muestra Resultados',CASE CP.Liberada WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Liberada', CASE CP.Modificada WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Modificada', CASE CP.MuestraContenido WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Muestra Contenido' FROM PruebaOnline P, CursoPruebaOnline CP,Cursos C WHERE P.IdPrueba=@idprueba AND P.TipoPrueba=@tipo AND P.IdPruebaOnline = CP.IdPruebaOnline AND C.IdCurso=CP.IdCurso "

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idprueba", idprueba)
        ' Here tipo is a bound value matched against PruebaOnline.TipoPrueba rather than a table
        ' suffix, so an unknown type simply yields no rows.
        cmd.Parameters.AddWithValue("@tipo", tipo)
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un Error al cargar los datos de la prueba seleccionada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Same fallback as loadPrueba: message box, close, then return the possibly empty
            ' table.
            cn.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the summary row for one test: usually the subject or essay name, Formas, question
    ''' count, PregA, teacher name and grade name. Column count and order depend on tipo, and
    ''' several columns are all called Nombre, so they are told apart by position rather than by
    ''' name.
    ''' </summary>
    Public Shared Function getDatos(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Parameters are cleared before any text is chosen so @Id ends up as the only bound
        ' parameter.
        cmd.Parameters.Clear()

        ' Each tipo in this list maps straight to a Pruebas table whose IdRel leads through
        ' RelAsigGrad to the subject and the grade.
        If tipo = "Curr" Or tipo = "Universitario" Or tipo = "Diag" Or tipo = "Libre" Or tipo = "PME" Or tipo = "Test" Then
            If tipo = "Test" Then
                ' Test returns only three columns, Formas, PregC and PregA, with no names.
                cmd.CommandText = "SELECT P.Formas, P.PregC, P.PregA FROM Pruebas" & tipo & " P WHERE P.IdPrueba = @Id "
            ElseIf tipo = "Libre" Then
                ' In MySQL an INNER JOIN without ON behaves as a cross join, and the WHERE clause
                ' then links Profesores and Grados, so Libre yields the same rows as the comma
                ' form used below.
                cmd.CommandText = "SELECT A.Nombre, P.Formas, P.PregC, P.PregA, Pr.Nombre, G.Nombre FROM Pruebas" & tipo & " P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura inner join Profesores Pr, Grados G WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor And R.IdGrado = G.IdGrado"
            ElseIf tipo = "Base" Then
                cmd.CommandText = "SELECT A.Nombre, P.Formas, P.PregC, 0 as PregA, Pr.Nombre, G.Nombre FROM Pruebas" & tipo & " P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura inner join Profesores Pr, Grados G WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor And R.IdGrado = G.IdGrado"
            Else
                cmd.CommandText = "SELECT A.Nombre, P.Formas, P.PregC, P.PregA, Pr.Nombre, G.Nombre FROM Pruebas" & tipo & " P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura, Profesores Pr, Grados G WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor And R.IdGrado = G.IdGrado"
            End If
        ElseIf tipo = "SIMCE" Then
            ' SIMCE tests have no IdRel; the grade is reached through the essay's DistEnsayosSIMCE
            ' rows, so an essay distributed to several subjects returns one row per distribution,
            ' with the essay name in the first column.
            cmd.CommandText = "SELECT E.Nombre, P.Formas, P.PregC, P.PregA, Pr.Nombre, G.Nombre FROM Pruebas" & tipo & " P INNER JOIN Ensayos" & tipo & " E ON P.IdEnsayo = E.IdEnsayo INNER JOIN DistEnsayos" & tipo & " D ON E.IdEnsayo = D.IdEnsayo INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Grados G ON R.IdGrado = G.IdGrado, Profesores Pr WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor"
        ElseIf tipo = "Base" Then
            cmd.CommandText = "SELECT A.Nombre, 1 as Formas, P.PregC, 0 as PregA, Pr.Nombre, G.Nombre FROM Pruebas" & tipo & " P INNER JOIN RelAsigGrad R ON P.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura, Profesores Pr, Grados G WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor And R.IdGrado = G.IdGrado"
        ElseIf tipo = "TP" Then
            ' TP has no subject or grade link, so both name columns are empty strings and PregA is
            ' 0; only the teacher's name comes from data.
            cmd.CommandText = "SELECT '' as Nombre, P.Formas, P.PregC, 0, Pr.Nombre, '' as Nombre FROM Pruebas" & tipo & " P , Profesores Pr WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor"
        ElseIf tipo = "PTU" Then
            ' PTU returns five columns in a different order: essay name, Formas, the essay's
            ' NumPreg, teacher name and PregME, so index 2 holds NumPreg here, not PregC.
            cmd.CommandText = "SELECT E.Nombre, P.Formas, E.NumPreg, Pr.Nombre, P.PregME FROM Pruebas" & tipo & " P INNER JOIN Ensayos" & tipo & " E ON P.IdEnsayo = E.IdEnsayo, Profesores Pr WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor"
        Else
            ' Any other tipo, such as PSU, takes the same shape, with the Pruebas and Ensayos
            ' table names completed by tipo.
            cmd.CommandText = "SELECT E.Nombre, P.Formas, E.NumPreg, Pr.Nombre, P.PregME FROM Pruebas" & tipo & " P INNER JOIN Ensayos" & tipo & " E ON P.IdEnsayo = E.IdEnsayo, Profesores Pr WHERE P.IdPrueba = @Id And Pr.IdProfesor = P.IdProfesor"
        End If
        cmd.Parameters.AddWithValue("@Id", id)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            ' On failure the message is shown and dt is returned as filled so far, usually empty.
            MsgBox("Se produjo un error al cargar los datos de la prueba seleccionada. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Teachers sorted by name, with Nombre first for display and IdProfesor second as the key.
    ''' </summary>
    Public Shared Function loadProf(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdProfesor FROM Profesores ORDER BY Nombre"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los profesores existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' All grades with Nombre and IdGrado, in whatever order the server returns, since no ORDER BY
    ''' is given.
    ''' </summary>
    Public Shared Function loadGrad(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdGrado FROM Grados"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same as loadGrad but leaves out the fourteen IdGrado values in the fixed list, so a grade
    ''' added under any other id appears here.
    ''' </summary>
    Public Shared Function loadGradosUniversitarios(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdGrado FROM Grados where not IdGrado in (1,2,3,4,5,6,7,8,9,10,11,12,20,21)"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Only grades that have at least one subject with a SIMCE essay distributed to it; DISTINCT
    ''' collapses the repeats from several subjects or essays per grade, and rows are ordered by
    ''' IdGrado rather than by name.
    ''' </summary>
    Public Shared Function loadGradSIMCE(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT G.Nombre, G.IdGrado FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado INNER JOIN DistEnsayosSIMCE D ON R.IdRel = D.IdRel ORDER BY G.IdGrado"

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los grados existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' With tipo "SIMCE" returns each subject of grade idgrado with its IdRel, one row per
    ''' RelAsigGrad link. Any other tipo ignores idgrado and returns the distinct subjects linked to
    ''' IdGrado 9 through 12, with IdAsignatura renamed IdRel, so the two branches put different
    ''' kinds of id in the same column. For example, a subject linked to grades 9, 10 and 11 appears
    ''' once, identified by its IdAsignatura.
    ''' </summary>
    Public Shared Function loadAsig(ByVal rutacn As String, ByVal idgrado As Integer, ByVal tipo As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "SIMCE" Then
            cmd.CommandText = "SELECT A.Nombre, R.IdRel FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE R.IdGrado = @id ORDER BY Nombre"
        Else
            cmd.CommandText = "SELECT DISTINCT A.Nombre, A.IdAsignatura AS IdRel FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE R.IdGrado < 13 And R.IdGrado > 8 ORDER BY Nombre"
        End If
        cmd.Parameters.Clear()
        ' @id is bound in both branches, although only the SIMCE text refers to it.
        cmd.Parameters.AddWithValue("@id", idgrado)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Overload without tipo: subjects of one grade that have Activo = 1, returning IdRel and also
    ''' IdAsignatura so both keys are available.
    ''' </summary>
    Public Shared Function loadAsig(ByVal rutacn As String, ByVal idgrado As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT A.Nombre, R.IdRel, A.IdAsignatura FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE R.IdGrado = @id And A.Activo = 1 ORDER BY Nombre"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idgrado)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Subjects of a grade with a level for each, for one student. With idalumno 0 every subject
    ''' gets level 1 through the CAST column; otherwise the join on RelAlumCur returns the student's
    ''' IdNivel and lists only subjects the student has a row for.
    ''' </summary>
    Public Shared Function loadAsigNiv(ByVal rutacn As String, ByVal idgrado As Integer, ByVal idalumno As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If idalumno = 0 Then
            cmd.CommandText = "SELECT A.Nombre, R.IdRel, CAST('1' AS SIGNED) FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE R.IdGrado = @id AND A.Activo = 1 ORDER BY Nombre"
        Else
            cmd.CommandText = "SELECT A.Nombre, R.IdRel, RA.IdNivel FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura INNER JOIN RelAlumCur RA ON R.IdRel = RA.IdRel WHERE R.IdGrado = @id AND RA.IdAlumno = @al AND A.Activo = 1 ORDER BY Nombre"
        End If
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idgrado)
        cmd.Parameters.AddWithValue("@al", idalumno)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Returning here skips the fallback below, so a failed first query gives an empty
            ' table instead of the default-level list.
            Return dt
        End Try
        ' If the student has no RelAlumCur rows for this grade, or the grade has no active
        ' subjects, the default list is loaded instead; e.g. a student with no rows in IdGrado 5
        ' gets every active subject of that grade at level 1.
        If dt.Rows.Count = 0 Then
            ' A fresh table lets the fallback's unnamed CAST column define the schema instead of
            ' being added beside the empty IdNivel column.
            dt = New DataTable()
            cmd.CommandText = "SELECT A.Nombre, R.IdRel, CAST('1' AS SIGNED) FROM Asignaturas A INNER JOIN RelAsigGrad R ON A.IdAsignatura = R.IdAsignatura WHERE R.IdGrado = @id AND A.Activo = 1 ORDER BY Nombre"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", idgrado)
            ' @al is bound again even though the fallback text does not use it.
            cmd.Parameters.AddWithValue("@al", idalumno)
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            End Try
        End If

        Return dt
    End Function

    ''' <summary>
    ''' SIMCE essays distributed to any subject of the given grade, each listed once by DISTINCT
    ''' even when it covers several subjects, sorted by name.
    ''' </summary>
    Public Shared Function loadEnsSIMCE(ByVal rutacn As String, ByVal idgrado As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT E.Nombre, E.IdEnsayo FROM EnsayosSIMCE E INNER JOIN DistEnsayosSIMCE D ON E.IdEnsayo = D.IdEnsayo INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel WHERE R.IdGrado = @id ORDER BY E.Nombre ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idgrado)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ensayos SIMCE existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' All PSU essays by name, with Nombre for display and IdEnsayo as the key.
    ''' </summary>
    Public Shared Function loadEnsPSU(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdEnsayo FROM EnsayosPSU ORDER BY Nombre"

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ensayos PSU existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' PTU counterpart of loadEnsPSU, reading EnsayosPTU with the same two columns.
    ''' </summary>
    Public Shared Function loadEnsPTU(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, IdEnsayo FROM EnsayosPTU ORDER BY Nombre"

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los ensayos PTU existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function
#End Region
End Class
