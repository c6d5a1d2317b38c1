' Reads test lists, configuration rows and survey records from the database, and writes
' configuration values and new survey rows. Every method points the shared connection cn at the
' connection string it receives; getCorreo uses rutamaster instead. It then attaches cn to the
' shared command cmd, sets the SQL, and either fills a fresh DataTable through the shared adapter
' da or opens cn, runs one statement and closes it again. Because cn, cmd and da are shared by
' every method, calls must not overlap, and each method replaces the command text and, where it
' binds parameters, first clears those left by earlier calls. Failures are caught inside each
' method: most show a MsgBox, the survey helpers stay silent, and callers get no exception, only
' an empty table or a default value.
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data
Imports System.Management
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms

Partial Public Class ConexionDB

#Region "Funciones pruebas"


    '************************
    'FUNCIONES PRUEBAS MARCADAS 
    'Devuelven un datatable con las pruebas marcadas en la db. Ademas comprueban si la prueba ha sido borrada para solo obtener las pruebas activas
    '*************************

    Public Shared Function LoadPruebasCorregidos2(ByVal rutacn As String, ByVal IdGrado As Integer, ByVal IdAsig As Long, ByVal tipo As String) As DataTable

        ' Lists the active tests of one kind for a grade and subject. The INNER JOIN with the
        ' matching Resultados table keeps only tests that have at least one result row, and
        ' DISTINCT collapses the repeats that several result rows would produce. The column named
        ' IdPrueba in the result is the Institucional column under an alias, not the test's own
        ' IdPrueba.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' tipo selects the table family and must equal one of the case labels. If it matches none,
        ' cmd keeps whatever command text the previous call left, and that statement is the one
        ' filled.
        Select Case tipo
            Case "Curr"
                cmd.CommandText = "SELECT DISTINCT PruebasCurr.Nombre, PruebasCurr.Fecha, PruebasCurr.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasCurr ON PruebasCurr.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosCurr ON PruebasCurr.IdPrueba = ResultadosCurr.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "' AND PruebasCurr.IdRel = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasCurr.Activo = '1'"

            Case "Diag"
                cmd.CommandText = "SELECT DISTINCT PruebasDiag.Nombre, PruebasDiag.Fecha, PruebasDiag.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasDiag ON PruebasDiag.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosDiag ON PruebasDiag.IdPrueba = ResultadosDiag.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "' AND PruebasDiag.IdRel = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasDiag.Activo = '1'"

            Case "Universitario"
                cmd.CommandText = "SELECT DISTINCT PruebasUniversitario.Nombre, PruebasUniversitario.Fecha, PruebasUniversitario.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasUniversitario ON PruebasUniversitario.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosUniversitario ON PruebasUniversitario.IdPrueba = ResultadosUniversitario.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "' AND PruebasUniversitario.IdRel = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasUniversitario.Activo = '1'"

            ' For SIMCE, and likewise PSU and PTU below, IdAsig is compared with IdEnsayo rather
            ' than IdRel, and the link to the grade goes through the DistEnsayos table.
            Case "SIMCE"
                cmd.CommandText = "SELECT DISTINCT PruebasSIMCE.Nombre, PruebasSIMCE.Fecha, PruebasSIMCE.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosSIMCE ON DistEnsayosSIMCE.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasSIMCE ON PruebasSIMCE.IdEnsayo = DistEnsayosSIMCE.IdEnsayo INNER JOIN ResultadosSIMCE ON PruebasSIMCE.IdPrueba = ResultadosSIMCE.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "'AND PruebasSIMCE.IdEnsayo = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasSIMCE.Activo = '1'"

            ' PSU and PTU do not filter by IdGrado, so tests of the ensayo are listed whatever
            ' grade is passed in. The joins still require an active course linked to that ensayo.
            Case "PSU"
                cmd.CommandText = "SELECT DISTINCT PruebasPSU.Nombre,  PruebasPSU.Fecha,  PruebasPSU.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPSU ON DistEnsayosPSU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPSU ON PruebasPSU.IdEnsayo = DistEnsayosPSU.IdEnsayo INNER JOIN ResultadosPSU ON PruebasPSU.IdPrueba = ResultadosPSU.IdPrueba WHERE PruebasPSU.IdEnsayo = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasPSU.Activo = '1'"

            Case "PTU"
                cmd.CommandText = "SELECT DISTINCT PruebasPTU.Nombre,  PruebasPTU.Fecha,  PruebasPTU.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN DistEnsayosPTU ON DistEnsayosPTU.IdRel = RelAsigGrad.IdRel INNER JOIN PruebasPTU ON PruebasPTU.IdEnsayo = DistEnsayosPTU.IdEnsayo INNER JOIN ResultadosPTU ON PruebasPTU.IdPrueba = ResultadosPTU.IdPrueba WHERE PruebasPTU.IdEnsayo = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasPTU.Activo = '1'"

            Case "PME"
                cmd.CommandText = "SELECT DISTINCT PruebasPME.Nombre, PruebasPME.Fecha, PruebasPME.Institucional as IdPrueba From Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasPME ON PruebasPME.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosPME ON PruebasPME.IdPrueba = ResultadosPME.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "' AND PruebasPME.IdRel = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasPME.Activo = '1'"

            Case "Libre"
                cmd.CommandText = "SELECT DISTINCT PruebasLibre.Nombre, PruebasLibre.Fecha, PruebasLibre.Institucional as IdPrueba FROM Cursos INNER JOIN RelAsigGrad ON Cursos.IdGrado = RelAsigGrad.IdGrado INNER JOIN PruebasLibre ON PruebasLibre.IdRel = RelAsigGrad.IdRel INNER JOIN ResultadosLibre ON PruebasLibre.IdPrueba = ResultadosLibre.IdPrueba WHERE Cursos.IdGrado = '" + IdGrado.ToString + "' AND PruebasLibre.IdRel = '" + IdAsig.ToString + "' AND Cursos.Activo = '1' AND PruebasLibre.Activo = '1'"

        End Select

        ' Fill opens the closed connection itself and closes it afterwards, which is why no
        ' explicit Open appears. On error the message is shown and the table is still returned.
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(" Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        LoadPruebasCorregidos2 = dt
    End Function

    Public Shared Function LoadPruebasCorregidosAlcalde(ByVal rutacn As String, ByVal IdGrado As Integer, ByVal IdAsig As Long, ByVal tipo As String) As DataTable

        ' Unlike LoadPruebasCorregidos2, this lists tests whose Institucional value is non-zero
        ' and returns the real IdPrueba. It ignores IdGrado and joins no Resultados table, so
        ' tests without any results are included. There are no Universitario or PTU cases here.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Select Case tipo
            Case "Curr"
                cmd.CommandText = "SELECT DISTINCT PruebasCurr.Nombre, PruebasCurr.Fecha, PruebasCurr.IdPrueba FROM PruebasCurr WHERE Institucional<>0 AND PruebasCurr.IdRel = '" + IdAsig.ToString + "' AND PruebasCurr.Activo = '1'"

            Case "Diag"
                cmd.CommandText = "SELECT DISTINCT PruebasDiag.Nombre, PruebasDiag.Fecha, PruebasDiag.IdPrueba FROM PruebasDiag where Institucional<>0 AND PruebasDiag.IdRel = '" + IdAsig.ToString + "' AND PruebasDiag.Activo = '1'"

            Case "SIMCE"
                cmd.CommandText = "SELECT DISTINCT PruebasSIMCE.Nombre, PruebasSIMCE.Fecha, PruebasSIMCE.IdPrueba FROM DistEnsayosSIMCE INNER JOIN PruebasSIMCE ON PruebasSIMCE.IdEnsayo = DistEnsayosSIMCE.IdEnsayo WHERE Institucional<>0 AND PruebasSIMCE.IdEnsayo = '" + IdAsig.ToString + "' AND PruebasSIMCE.Activo = '1'"

            Case "PSU"
                cmd.CommandText = "SELECT DISTINCT PruebasPSU.Nombre,  PruebasPSU.Fecha,  PruebasPSU.IdPrueba FROM DistEnsayosPSU INNER JOIN PruebasPSU ON PruebasPSU.IdEnsayo = DistEnsayosPSU.IdEnsayo WHERE Institucional<>0 and PruebasPSU.IdEnsayo = '" + IdAsig.ToString + "' AND PruebasPSU.Activo = '1'"

            ' PME is matched by IdEnsayo through DistEnsayosPME here, while LoadPruebasCorregidos2
            ' matches PME by IdRel. For this case IdAsig must therefore carry an ensayo id.
            Case "PME"
                cmd.CommandText = "SELECT DISTINCT PruebasPME.Nombre, PruebasPME.Fecha, PruebasPME.IdPrueba FROM DistEnsayosPME INNER JOIN PruebasPME ON PruebasPME.IdEnsayo = DistEnsayosPME.IdEnsayo WHERE Institucional<>0 and PruebasPME.IdEnsayo = '" + IdAsig.ToString + "' AND PruebasPME.Activo = '1'"

            Case "Libre"
                cmd.CommandText = "SELECT DISTINCT PruebasLibre.Nombre, PruebasLibre.Fecha, PruebasLibre.IdPrueba FROM PruebasLibre WHERE Institucional<>0 AND PruebasLibre.IdRel = '" + IdAsig.ToString + "' AND PruebasLibre.Activo = '1'"

        End Select

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(" Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        LoadPruebasCorregidosAlcalde = dt
    End Function
#End Region

#Region "Config"
    Public Shared Sub updateClasif(ByVal rutacn As String, ByVal activo As Boolean, ByVal corte1 As Decimal, ByVal corte2 As Decimal)

        ' The UPDATE has no WHERE clause, so the same three values are written into every row of
        ' Config. Parameters are cleared first because cmd is shared and may still hold values
        ' from another method.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Config SET ClasActivo = @activo, C1Clas = @corte1, C2Clas = @corte2"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@activo", activo)
        cmd.Parameters.AddWithValue("@corte1", corte1)
        cmd.Parameters.AddWithValue("@corte2", corte2)

        ' cn is closed in both branches so that a failed statement does not leave the shared
        ' connection open. Otherwise the next caller's cn.Open would throw because the connection
        ' is already open.
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al actualizar los parametros de clasificación por niveles en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Shared Sub updateNivelesCurr(ByVal rutacn As String, ByVal niv1 As String, ByVal niv2 As String, ByVal niv3 As String, ByVal niv4 As String, ByVal corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer, ByVal nivc As Integer)

        ' Stores four level names, three cut-offs and nivc in every Config row. Example: cut-offs
        ' 40, 60 and 80 go to C1NivC, C2NivC and C3NivC in that order. Nothing here checks that
        ' they ascend.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Config SET NivC1 = @niv1, NivC2 = @niv2, NivC3 = @niv3, NivC4 = @niv4, C1NivC = @corte1, C2NivC = @corte2, C3NivC = @corte3, NivC = @nivc"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@niv1", niv1)
        cmd.Parameters.AddWithValue("@niv2", niv2)
        cmd.Parameters.AddWithValue("@niv3", niv3)
        cmd.Parameters.AddWithValue("@niv4", niv4)
        cmd.Parameters.AddWithValue("@corte1", corte1)
        cmd.Parameters.AddWithValue("@corte2", corte2)
        cmd.Parameters.AddWithValue("@corte3", corte3)
        cmd.Parameters.AddWithValue("@nivc", nivc)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al actualizar los niveles de logro en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Shared Sub updateNivelesSIMCE(ByVal rutacn As String, ByVal nivel1 As String, ByVal nivel2 As String, ByVal nivel3 As String)

        ' The method parameters nivel1 to nivel3 are bound to the placeholders @niv1 to @niv3 and
        ' land in NivS1 to NivS3.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Config SET NivS1 = @niv1, NivS2 = @niv2, NivS3 = @niv3"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@niv1", nivel1)
        cmd.Parameters.AddWithValue("@niv2", nivel2)
        cmd.Parameters.AddWithValue("@niv3", nivel3)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al actualizar los niveles de logro en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Shared Sub guardaLogo(ByVal rutacn As String, ByVal blob() As Byte, ByVal ext As String)

        ' Keeps the image bytes and their extension in the same row so that they stay paired. Both
        ' are overwritten in every Config row.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE Config SET Logo = @logo, Ext = @ext"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@logo", blob)
        cmd.Parameters.AddWithValue("@ext", ext)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al guardar el logo institucional en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Public Shared Function borraLogo(ByVal rutacn As String) As String

        ' Works in two steps: first it reads the current extension, then it sets Logo and Ext to
        ' null. The returned value is the extension read beforehand, or an empty string when it
        ' could not be read.
        Dim ext As String = ""

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Ext FROM Config"
        cmd.Parameters.Clear()

        Try
            cn.Open()
            ' If Config has no rows, ExecuteScalar returns Nothing and ToString throws. The catch
            ' shows the message and ext stays empty. Either way the clearing UPDATE below still
            ' runs.
            ext = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al obtener la extensión del logo institucional almacenado en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try

        cmd.CommandText = "UPDATE Config SET Logo = @logo, Ext = @ext"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@logo", Nothing)
        cmd.Parameters.AddWithValue("@ext", Nothing)

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al eliminar el logo institucional en la base de datos. Error: " & ErrorToString() & " (" & ex.GetType.ToString & ")", MsgBoxStyle.Critical, "Error")
        End Try

        Return ext
    End Function

    Public Shared Function getConfig(ByVal rutacn As String, ByVal IdCliente As Long) As DataTable

        ' Returns every column of every Config row. On failure the message is shown and the table
        ' comes back empty.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT * FROM Config"
        cmd.Parameters.Clear()

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al obtener los parámetros de configuración para el cliente seleccionado", MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function

    Public Shared Function getConfig(ByVal rutacn As String) As DataTable

        ' Runs the same query: every column of every Config row, or an empty table after an error.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT * FROM Config"
        cmd.Parameters.Clear()

        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al obtener los parámetros de configuración para el cliente seleccionado", MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function
#End Region

#Region "Alumnos"

    'Obtiene el correo del profesor con el rut indicado
    Public Shared Function getCorreo(ByVal rut As String) As String

        ' Validates the rut before touching the database. An invalid rut shows a message and
        ' returns an empty string without running any query. The lookup uses the database named by
        ' rutamaster, not a connection string from the caller.
        Dim correo As String = ""

        If Not Funciones.verRut(rut) Then
            MsgBox("El rut indicado no es válido", MsgBoxStyle.Critical, "Error")
            Return correo
        End If

        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Correo FROM Profesores WHERE Rut = @rut"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)

        Try
            cn.Open()
            ' When no professor has this rut, ExecuteScalar returns Nothing and ToString throws.
            ' The catch then shows the error and the empty string is returned.
            correo = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox("Se produjo un error al obtener el correo asociado al profesor seleccionado", MsgBoxStyle.Critical, "Error")
        End Try

        Return correo
    End Function

#End Region

#Region "Reportería"

    Public Shared Function datagrado(ByVal rutacn As String, ByVal Curso As Integer) As DataTable
        ' Lists the students enrolled in course Curso through RelAlumCur. DISTINCT keeps a student
        ' listed once even when several RelAlumCur rows link them to that course.
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT Alumnos.IdAlumno, Alumnos.Nombre, Alumnos.Mail  FROM Alumnos INNER JOIN RelAlumCur On Alumnos.IdAlumno = RelAlumCur.IdAlumno WHERE RelAlumCur.IdCurso = '" + Curso.ToString + "'"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(" Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        datagrado = dt
    End Function

#End Region

#Region "Encuestas"
    'Function que devuelve el id del tipo de test respondido por el alumno
    Public Shared Function GetIdTipoTest(ByVal rutacn As String, ByVal id As Integer) As Integer

        ' Looks up the test type linked to a test id in RelTest. Since ExecuteScalar reads only
        ' the first column of the first row, one value is used even if several rows match.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdTipoTest FROM RelTest WHERE IdPrueba ='" + id.ToString + "'"
        Dim NumTest As Integer
        Try

            cn.Open()
            ' A missing row gives Nothing, which CType turns into 0. An error leaves NumTest at
            ' its default of 0, so 0 means either not found or failed.
            NumTest = CType(cmd.ExecuteScalar, Integer)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return NumTest

    End Function
    Public Shared Function GetRutAlumno(ByVal rutacn As String, ByVal id As Integer) As String

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Rut FROM Alumnos WHERE IdAlumno ='" + id.ToString + "'"
        Dim Rut As String = ""
        Try

            cn.Open()
            ' CType of Nothing to String yields Nothing, so an unknown IdAlumno returns Nothing
            ' rather than the empty string the variable started with. Only an exception leaves it
            ' empty.
            Rut = CType(cmd.ExecuteScalar, String)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return Rut

    End Function
    Public Shared Function GetNombreTest(ByVal rutacn As String, ByVal id As Integer) As String

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM TipoTest WHERE IdTipoTest ='" + id.ToString + "'"
        Dim Test As String = ""
        Try

            cn.Open()
            ' ToString is called on the result here, so an unknown IdTipoTest throws inside the
            ' Try and the empty string is returned.
            Test = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return Test

    End Function
    Public Shared Function VERIFEncuestaBase(ByVal rutacn As String, ByVal id As Integer) As Boolean

        ' Reports whether EncuestasBase has a row for the survey id. Example: a row with
        ' IdEncuestaBase 12 gives True. No row gives Nothing, which converts to 0 and so False. An
        ' error also gives False.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IdEncuestaBase FROM EncuestasBase WHERE IdEncuesta ='" + id.ToString + "'"
        Dim idest As Integer = 0
        Try

            cn.Open()
            idest = CType(cmd.ExecuteScalar, Integer)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        If idest > 0 Then

            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function CrearEncuestaBase(ByVal rutacn As String) As Boolean

        ' Example: if the largest IdEncuesta is 57, one EncuestasBase row with IdEncuesta 57 is
        ' inserted. Nothing here looks for an existing base row; VERIFEncuestaBase performs that
        ' lookup separately.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The base record is tied to the highest IdEncuesta. If Encuestas is empty, MAX returns
        ' NULL, the conversion throws and False is returned without inserting.
        cmd.CommandText = "SELECT MAX(IdEncuesta) FROM Encuestas"
        Dim id As Integer = 0
        Try

            cn.Open()
            id = CType(cmd.ExecuteScalar, Integer)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return False
        End Try

        ' The id goes into the statement as a quoted literal built from the value read above, not
        ' as a parameter.
        cmd.CommandText = "INSERT INTO EncuestasBase(IdEncuesta) " & _
                          "VALUES ('" + id.ToString + "')"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return False
        End Try

        ' True is returned only when both statements succeeded.
        Return True

    End Function
    Public Shared Function CrearTemaEncuestaBase(ByVal rutacn As String, ByVal texto As String, ByVal idtipo As Integer) As Integer

        ' Inserts a topic and returns its new IdTema. texto is bound through a parameter, while
        ' idtipo is concatenated into the statement as a quoted literal.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO Temas(Nombre, IdTipo) " & _
                          "VALUES (@texto, '" + idtipo.ToString + "')"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@texto", texto)
        Dim id As Integer
        Try

            cn.Open()
            cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment value this insert produced on this command.
            ' CInt narrows it from Long, so a value above Integer.MaxValue throws and id stays 0.
            id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        ' The id returned comes from the insert and is read back by that id. If the insert
        ' failed, no row is found and 0 is returned.
        cmd.CommandText = "SELECT IdTema FROM Temas WHERE IdTema = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", id)
        Try

            cn.Open()
            ' CType turns a missing row into 0, so the caller gets 0 whenever the new topic cannot
            ' be read back.
            id = CType(cmd.ExecuteScalar, Integer)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return id

    End Function

#End Region

End Class
