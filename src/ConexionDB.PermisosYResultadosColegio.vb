Imports MySql.Data.MySqlClient
Imports MySql.Data

Imports System.Data.OleDb
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Text.RegularExpressions

Partial Public Class ConexionDB

    ''Es necesario apuntar al master, ya que ahí estan los RUT de los alcaldes.
    Public Shared Sub updatePassALCALDE(ByVal idmanager As String, ByVal rutacn As String, ByVal Correo As String, ByVal pass As String, ByVal rutacn2 As String)
        ' Only the mayor's email is given, so the Rut is looked up first and then used as the key
        ' for every password update that follows.
        Dim RUT As String = ""
        cn.ConnectionString = rutacn2
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Rut FROM Manager P WHERE Correo = @Corr"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Corr", Correo)
        Try
            cn.Open()
            ' If no Manager row has this email, ExecuteScalar returns Nothing and ToString throws,
            ' so control goes to the Catch and no password is changed anywhere.
            RUT = cmd.ExecuteScalar.ToString()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cambiar la contraseña. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
            ' Leaving here means no password is written if the Rut could not be found.
            Exit Sub
        End Try
        cn.ConnectionString = rutacn2
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The Manager row is matched by the Rut found above, not by the email, so the same key
        ' also works in the client databases.
        cmd.CommandText = "UPDATE Manager SET Pass = @pass WHERE Rut = @rut"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@pass", pass)
        cmd.Parameters.AddWithValue("@rut", RUT)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cambiar la contraseña. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
            ' If the Manager update fails, the client databases are not touched.
            Exit Sub
        End Try
        Dim t As DataTable
        ' Each row of this table names a client whose own database has a Profesores row with the
        ' mayor's Rut, and that row gets the same new password.
        t = InstitucionesDeAlcalde(idmanager)
        For Each s In t.Rows
            ' Each client has its own connection string, so the shared cn is pointed at a
            ' different database on each pass.
            Dim rutacn3 As String = ObtenerConexionBDCliente(s("IdCliente"))
            cn.ConnectionString = rutacn3
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "UPDATE Profesores SET Pass = @pass WHERE Rut = @rut"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@pass", pass)
            cmd.Parameters.AddWithValue("@rut", RUT)
            ' A failure here reports which client failed and moves on to the next one, so some
            ' client databases can keep the old password.
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cambiar la contraseña en Base de datos de " & NombreCliente(s("IdCliente")) & ". Error: " + ErrorToString(), vbCritical, "Error")
                cn.Close()
            End Try
        Next
        ' This message is shown whenever the loop ends, even if one or more client updates failed.
        MsgBox("Contraseña actualizada.", vbInformation, "Éxito")

    End Sub

    ''' <summary>
    ''' Returns Nombre and Rut of every teacher in the given client database except the one with the
    ''' given Rut. If the query fails, it returns an empty table.
    ''' </summary>
    Public Shared Function ProfesEnCliente(ByVal rutacn As String, ByVal rut As String) As DataTable
        Dim e As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre, Rut FROM Profesores where Rut<>@rut"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        ' The adapter opens and closes the shared connection itself during Fill, so there is no
        ' Open or Close call here.
        da.SelectCommand = cmd
        Try
            da.Fill(e)
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtener Profesores de un cliente. Error: " + ErrorToString(), vbCritical, "Error")
        End Try
        ProfesEnCliente = e
    End Function

    ''' <summary>
    ''' Returns distinct teacher Ruts from the master database. A teacher is included if they are
    ''' linked to any client tied to manager IdAlcalde through RelManSubCliente, is not the manager,
    ''' and is not already linked to client IDBDalcalde. For example, with IdAlcalde 7 and
    ''' IDBDalcalde 3, it returns teachers of manager 7's clients minus those that already belong to
    ''' client 3.
    ''' </summary>
    Public Shared Function profesDelAlcalde(ByVal IDBDalcalde As Long, ByVal IdAlcalde As Long) As DataTable
        Dim e As New DataTable
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Both ids are Long values written straight into the text, so no parameters are needed.
        ' The last NOT IN subquery is the same query that ProfesConAccesoABD runs, so the two
        ' methods return disjoint lists.
        cmd.CommandText = "SELECT distinct P.Rut FROM RelProfClien R, Profesores P where R.IdProfesor=P.IdProfesor and  R.IdCliente in (select IdCliente from RelManSubCliente where IdManager=" & IdAlcalde & ") and Rut<>(select Rut from Manager where IdManager=" & IdAlcalde & ") and rut not in (SELECT distinct P.Rut FROM RelProfClien R, Profesores P where R.IdProfesor=P.IdProfesor and R.IdCliente =" & IDBDalcalde & " and Rut<> (select Rut from Manager where IdManager=" & IdAlcalde & "))"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(e)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener profesores del alcalde. Error: " + ErrorToString(), vbCritical, "Error")
        End Try
        profesDelAlcalde = e
    End Function

    ''' <summary>
    ''' Returns distinct Ruts of teachers linked to client IDBDalcalde in RelProfClien, leaving out
    ''' the manager's own Rut. If the query fails, it returns an empty table.
    ''' </summary>
    Public Shared Function ProfesConAccesoABD(ByVal IDBDalcalde As Long, ByVal IDAlcalde As Long) As DataTable
        Dim e As New DataTable
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT distinct P.Rut FROM RelProfClien R, Profesores P where R.IdProfesor=P.IdProfesor and R.IdCliente =" & IDBDalcalde & " and Rut<> (select Rut from Manager where IdManager=" & IDAlcalde & ")"
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(e)
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener profesores con acceso a la Base de Datos " & IDBDalcalde & ". Error: " + ErrorToString(), vbCritical, "Error")
        End Try
        ProfesConAccesoABD = e
    End Function

    ''' <summary>
    ''' Runs the same email-to-Rut lookup as updatePassALCALDE, but always against the master
    ''' database. It returns "" if nothing matches or the query fails.
    ''' </summary>
    Public Shared Function RutDeAlcalde(ByVal correo As String) As String
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT P.Rut FROM Manager P WHERE Correo = @Corr"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Corr", correo)
        Dim rutA As String = ""
        Try
            cn.Open()
            rutA = cmd.ExecuteScalar.ToString()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtener Rut de Alcalde. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        RutDeAlcalde = rutA
    End Function

    ''' <summary>
    ''' Returns the IdProfesor for a Rut as text, or "" when the Rut is absent or the query fails.
    ''' AgregarPermiso and BorrarPermiso paste this result straight into their SQL.
    ''' </summary>
    Public Shared Function ObtenerIDProfesor(ByVal Rut As String) As String
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdProfesor FROM Profesores where Rut = @RUT"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@RUT", Rut)
        Dim id As String = ""
        Try
            cn.Open()
            id = cmd.ExecuteScalar.ToString()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener ID de profesor. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        ObtenerIDProfesor = id
    End Function

    ''' <summary>
    ''' Links a teacher to client IDBD in RelProfClien. It returns True only when the INSERT runs
    ''' without an exception.
    ''' </summary>
    Public Shared Function AgregarPermiso(ByVal Rut As String, ByVal IDBD As Long) As Boolean
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' ObtenerIDProfesor runs while this line is evaluated, reusing cmd and closing cn.
        ' CommandText is set only after it returns, so the INSERT text replaces its SELECT. With
        ' IdProfesor 15 and IDBD 3, the text is "INSERT INTO RelProfClien VALUES (15 ,3);", where
        ' the values follow the table's column order. An empty id gives "( ,3)", which fails and
        ' returns False.
        cmd.CommandText = "INSERT INTO RelProfClien VALUES (" + ObtenerIDProfesor(Rut) + " ," & IDBD & ");"
        ' This also removes the @RUT parameter that ObtenerIDProfesor left on the shared cmd.
        cmd.Parameters.Clear()
        Dim Resultado As Boolean = False
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            Resultado = True
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar Permiso. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        AgregarPermiso = Resultado
    End Function

    ''' <summary>
    ''' Removes the teacher's link to client IDBD, finding the id the same way AgregarPermiso does.
    ''' A DELETE that matches no row still returns True, because only an exception makes the result
    ''' False.
    ''' </summary>
    Public Shared Function BorrarPermiso(ByVal Rut As String, ByVal IDBD As Long) As Boolean
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM RelProfClien WHERE IdProfesor=" + ObtenerIDProfesor(Rut) + " and IdCliente=" & IDBD
        cmd.Parameters.Clear()
        Dim Resultado As Boolean = False
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            Resultado = True
        Catch ex As Exception
            MsgBox("Se produjo un error al Borrar Permiso. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
        BorrarPermiso = Resultado
    End Function

    Public Shared Function grupoEjesEnsayo(ByVal ensayo As Integer, ByVal rutacn As String) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Counts how many DistEjesPSU rows each IdEje has for the test and pairs each count with
        ' the axis name from Ejes.
        cmd.CommandText = "SELECT D.IdEje,COUNT(D.IdEje) AS Cantidad,E.Nombre FROM DistEjesPSU D,Ejes E WHERE IdEnsayo=@ensayo AND E.IdEje =D.IdEje  GROUP BY D.IdEje ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        Try
            ' cn is shared by every method here, and Open needs it closed, so this loop spins
            ' until the connection reports Closed.
            While cn.State <> ConnectionState.Closed
            End While

            cn.Open()

            ' Load copies the whole reader into the table before the connection is closed on the
            ' next line.
            tabla.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar grupos de Ejes del Ensayo. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try

        grupoEjesEnsayo = tabla
    End Function

    Public Shared Function grupoEjesEnsayoPTU(ByVal ensayo As Integer, ByVal rutacn As String) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Same grouping as grupoEjesEnsayo over the PTU tables. EjesPTU names its key IdEjes, so
        ' the join compares that column with D.IdEje.
        cmd.CommandText = "SELECT D.IdEje,COUNT(D.IdEje) AS Cantidad,E.Nombre FROM DistEjesPTU D,EjesPTU E WHERE D.IdEnsayo=@ensayo AND E.IdEjes =D.IdEje  GROUP BY D.IdEje ASC"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        Try
            While cn.State <> ConnectionState.Closed
            End While

            cn.Open()

            tabla.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar grupos de Ejes del Ensayo. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try

        grupoEjesEnsayoPTU = tabla
    End Function
    ''' <summary>
    ''' Counts the questions of a test that have T.Diag = 1, are tagged with the given axis in
    ''' RelPreguntaDiag, and have NAlt = 5. The test is reached through DistEnsayosPSU by matching
    ''' IdRel.
    ''' </summary>
    Public Shared Function pregsConEjesEnsayo(ByVal ensayo As Integer, ByVal eje As Integer, ByVal rutacn As String) As Integer
        Dim cantidad As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT COUNT(P.IdPregunta) AS Cantidad FROM PreguntasBase P,DistEnsayosPSU D, PreguntaBaseEnTipo T, RelPreguntaDiag TD WHERE T.IdPregunta=P.IdPregunta and P.IdPregunta=TD.idPregunta and T.Diag=1 and P.IdRel=D.IdRel AND D.IdEnsayo=@ensayo AND TD.IdEje=@eje AND P.NAlt=5"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ensayo", ensayo)
        cmd.Parameters.AddWithValue("@eje", eje)
        Try
            While cn.State <> ConnectionState.Closed
            End While

            cn.Open()
            ' The COUNT comes back as an Object and is implicitly converted to Integer. On any
            ' error, cantidad stays 0.
            cantidad = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar número de preguntas disponibles de un Eje perteneciente a un Ensayo PSU. Error: " + ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try

        pregsConEjesEnsayo = cantidad
    End Function

    ''' <summary>
    ''' Returns one row per course (and per level when ClasActivo is True), with the average,
    ''' maximum, minimum and standard deviation of Columna for test ID. Columna, cliente and tipo
    ''' are pasted into the SQL text, so Columna must be a column of the Resultados table named by
    ''' tipo.
    ''' </summary>
    Public Shared Function getResultadosCurso(ByVal rutacn As String, ByVal ID As Long, ByVal Columna As String, ByVal cliente As String, ByVal tipo As String, ByVal ClasActivo As Boolean, Optional niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "") As DataTable
        Dim inst As String = EsInstitucional(ID, tipo, rutacn)
        Dim NombreColegio As String = ""
        Dim separador As String = ""
        ' When EsInstitucional gives anything other than "0", each course name gets the client's
        ' name and "->" in front. For example, client "A" and course "3B" give "A->3B".
        If inst <> "0" Then
            NombreColegio = NombreCliente(cliente)
            separador = "->"
        End If
        Dim t As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If ClasActivo = True Then
            ' The CASE appends niv1, niv2 or niv3 to the course name according to RA.IdNivel. Any
            ' other level makes the CASE NULL, and MySQL's CONCAT then makes the whole Curso NULL.
            cmd.CommandText = "SELECT RA.IdNivel , " + cliente + " as cliente, C.IdCurso, CONCAT( @colegio, @separador,C.Nombre, CASE RA.IdNivel WHEN '1' THEN CAST(@niv1 AS CHAR(100)) WHEN '2' THEN CAST(@niv2 AS CHAR(100)) WHEN '3' THEN CAST(@niv3 AS CHAR(100)) END) AS Curso, avg(" + Columna + ") as 'Promedio', MAX(" + Columna + ") as 'Maxima', MIN(" + Columna + ") as 'Minima', STD(" + Columna + ") as 'Desviacion Estandar' FROM Resultados" + tipo + " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON C.IdCurso=RA.IdCurso WHERE R.IdPrueba = @id group by cliente, C.IdCurso, RA.IdNivel"
        Else
            ' Without levels, the inner SELECT DISTINCT keeps one row per student and course, so a
            ' student with several level rows for the same course is counted once. IdNivel is
            ' fixed at 1.
            cmd.CommandText = "SELECT 1 as IdNivel , " + cliente + " as cliente, C.IdCurso, CONCAT( @colegio, @separador,C.Nombre) AS Curso, avg(" + Columna + ") as 'Promedio', MAX(" + Columna + ") as 'Maxima', MIN(" + Columna + ") as 'Minima', STD(" + Columna + ") as 'Desviacion Estandar' FROM Resultados" + tipo + " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA ON A.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON C.IdCurso=RA.IdCurso WHERE R.IdPrueba = @id group by cliente, C.IdCurso"
        End If

        ' The level parameters are added in both branches, and the second query simply does not
        ' refer to them.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@colegio", NombreColegio)
        cmd.Parameters.AddWithValue("@separador", separador)
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)
        da.SelectCommand = cmd
        Try
            da.Fill(t)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de cursos deleccionados por " + Columna + ". Error: " + ErrorToString(), vbCritical, "Error")
        End Try

        getResultadosCurso = t
    End Function

    ''' <summary>
    ''' Aggregates Columna over every result of test ID in one row labelled with nombre. The row has
    ''' the same column names and order as getResultadosCurso's rows.
    ''' </summary>
    Public Shared Function getResultadosColegio(ByVal rutacn As String, ByVal ID As Long, ByVal Columna As String, ByVal cliente As String, ByVal tipo As String, ByVal nombre As String) As DataTable

        Dim inst As String = EsInstitucional(ID, tipo, rutacn)
        Dim NombreColegio As String = ""
        Dim separador As String = ""
        If inst <> "0" Then
            NombreColegio = NombreCliente(cliente)
            separador = "->"
        End If
        Dim t As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' IdNivel and IdCurso are both set to 0 here, which keeps this school-wide row apart from
        ' the per-course rows, whose ids come from the database.
        cmd.CommandText = "SELECT 0 as 'IdNivel' , " + cliente + " as 'cliente', 0 as 'IdCurso' , @nombre AS Curso, avg(" + Columna + ") as 'Promedio', MAX(" + Columna + ") as 'Maxima', MIN(" + Columna + ") as 'Minima', STD(" + Columna + ") as 'Desviacion Estandar' FROM Resultados" + tipo + " R INNER JOIN Alumnos A ON R.IdAlumno = A.IdAlumno INNER JOIN RelAlumCur RA ON A.IdAlumno = RA.IdAlumno INNER JOIN Cursos C ON C.IdCurso=RA.IdCurso WHERE R.IdPrueba = @id "

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@nombre", nombre)
        da.SelectCommand = cmd
        Try
            da.Fill(t)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de colegios seleccionados deleccionados por " + Columna + ". Error: " + ErrorToString(), vbCritical, "Error")
        End Try

        getResultadosColegio = t
    End Function

End Class
