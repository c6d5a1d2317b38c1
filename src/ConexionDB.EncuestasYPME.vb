' Database helpers for survey questions and their topics, answer types and their option columns, a
' student's mail, creating and configuring the DB50 database, and PME axes, skills, areas and test
' answers. Every method works through the same shared cn and cmd, so calls are not independent:
' each one overwrites cmd.CommandText and, where it clears them, the parameters. Methods taking
' rutacn set cn.ConnectionString first. insEjePME, insHabPME, insSEjePME and the two test inserts
' take no connection string and run against whatever cn was last given. New ids come from
' cmd.LastInsertedId, a MySqlCommand property, and are then read back with a SELECT.
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Management
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Security.Cryptography
Partial Public Class ConexionDB

    ''' <summary>
    ''' Inserts a question name into PreguntasEncuestaBase and returns its new IdPregunta. That id
    ''' is the value CargartemasEncuesta takes as idPreg.
    ''' </summary>
    Public Shared Function CargarPregEncuesta(ByVal rutacn As String, ByVal Nombre As String) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim idPreg As Integer
        'Se inserta la pregunta en la db
        cmd.CommandText = "INSERT INTO PreguntasEncuestaBase(Nombre) VALUES (@Nombre)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", Nombre.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' If the INSERT throws, idPreg keeps its default 0 and the SELECT below looks up id 0.
            idPreg = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        'Se obtiene el codigo de la pregunta
        cmd.CommandText = "SELECT IdPregunta FROM PreguntasEncuestaBase WHERE IdPregunta = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", idPreg)
        Try
            cn.Open()
            ' ExecuteScalar returns Nothing when no row matches, and Nothing becomes 0 in an
            ' Integer. So 0 is what a caller gets when the row is not found.
            idPreg = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return idPreg
    End Function

    ''' <summary>
    ''' Links a question to one topic by inserting a PreguntaEnTema row, one row per call. Errors
    ''' are swallowed and True is returned in every case, so the result does not report success.
    ''' </summary>
    Public Shared Function CargartemasEncuesta(ByVal rutacn As String, ByVal idPreg As Integer, ByVal idtema As Integer) As Boolean
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        'Se ingresan los temas de la encuesta (incluidos los extras)
        cmd.CommandText = "INSERT INTO PreguntaEnTema(IdTema, IdPregunta) VALUES ('" & idtema.ToString & "','" & idPreg.ToString & "')"
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the Nombre of the Tipos row with the given IdTipo. It returns the initial empty
    ''' string when the query fails, after showing the message box, and Nothing when no row matches.
    ''' </summary>
    Public Shared Function CargarTipoResp(ByVal rutacn As String, ByVal tipo As Integer) As String
        Dim p As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM Tipos WHERE IdTipo = '" & tipo.ToString & "'"
        Try
            cn.Open()
            p = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los tipos de pregunta disponibles. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Same lookup as CargarTipoResp, but it reads the Opciones column into an Integer. Both a
    ''' missing row and a failed query give 0.
    ''' </summary>
    Public Shared Function CargarOpciones(ByVal rutacn As String, ByVal tipo As Integer) As Integer
        Dim p As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Opciones FROM Tipos WHERE IdTipo = '" & tipo.ToString & "'"
        Try
            cn.Open()
            p = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los tipos de pregunta disponibles. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Returns the Opciones value together with columns A to J of one Tipos row as a DataTable.
    ''' da.Fill opens and closes cn itself when it is closed, so no explicit Open is needed. On
    ''' error the message is shown and the empty table is returned.
    ''' </summary>
    Public Shared Function CargarOpcionesTIPO(ByVal rutacn As String, ByVal idtipo As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Opciones, A, B, C, D, E, F, G, H, I, J FROM Tipos WHERE IdTipo ='" & idtipo.ToString & "'"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las encuestas almacenadas en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Reads the Mail of one student by IdAlumno. If no student matches, ExecuteScalar returns
    ''' Nothing and ToString throws. The Catch then shows the error message, and the function
    ''' returns the empty string assigned at the start.
    ''' </summary>
    Public Shared Function getMail(ByVal rutacn As String, ByVal id As Int32) As String
        getMail = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT A.Mail FROM Alumnos A WHERE A.IdAlumno = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        Try
            cn.Open()
            getMail = cmd.ExecuteScalar.ToString
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al obtener el correo del alumno seleccionado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the DB50 database through the master catalog of a SQL Server instance on the local
    ''' machine, on port 1434. It sets the database options one ALTER at a time. Then it calls
    ''' restauraBase with the same connection string and the Utilidades folder under the
    ''' application's startup path.
    ''' </summary>
    Public Shared Sub crearBase(ByVal rutacn As String)
        cn.ConnectionString = "Data Source=" & Environment.MachineName & ",1434;Initial Catalog=master; User Id=sa;Password=YOUR_PASSWORD; Trusted_Connection=True"
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cn.Open()
            ' The data and log files get fixed starting sizes of 5 MB and 1 MB, growing by 1 MB
            ' and by 10 %. Every later statement names [DB50], so the CREATE has to succeed first;
            ' if it fails, control jumps straight to the Catch.
            cmd.CommandText = "CREATE DATABASE [DB50] ON PRIMARY (NAME = N'DB50', FILENAME = N'C:\Program Files (x86)\Microsoft SQL Server\MSSQL10_50.TALNEVIO\MSSQL\DATA\DB50.mdf' , SIZE = 5120KB , FILEGROWTH = 1024KB) LOG ON (NAME = N'DB50_log', FILENAME = N'C:\Program Files (x86)\Microsoft SQL Server\MSSQL10_50.TALNEVIO\MSSQL\DATA\DB50_log.ldf' , SIZE = 1024KB , FILEGROWTH = 10%)"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET COMPATIBILITY_LEVEL = 100"
            cmd.ExecuteNonQuery()
            ' Each option is set by its own statement on the one open connection. The first
            ' statement that throws skips the remaining options and the restore call, leaving the
            ' database partly configured.
            cmd.CommandText = "ALTER DATABASE [DB50] SET ANSI_NULL_DEFAULT OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET ANSI_NULLS OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET ANSI_PADDING OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET ANSI_WARNINGS OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET ARITHABORT OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET AUTO_CLOSE OFF" : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET AUTO_CREATE_STATISTICS ON " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET AUTO_SHRINK OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET AUTO_UPDATE_STATISTICS ON " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET CURSOR_CLOSE_ON_COMMIT OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET CURSOR_DEFAULT  GLOBAL " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET CONCAT_NULL_YIELDS_NULL OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET NUMERIC_ROUNDABORT OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET QUOTED_IDENTIFIER OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET RECURSIVE_TRIGGERS OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET  DISABLE_BROKER " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET AUTO_UPDATE_STATISTICS_ASYNC OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET DATE_CORRELATION_OPTIMIZATION OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET PARAMETERIZATION SIMPLE " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET READ_COMMITTED_SNAPSHOT OFF " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET  READ_WRITE " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET RECOVERY SIMPLE " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET  MULTI_USER " : cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER DATABASE [DB50] SET PAGE_VERIFY CHECKSUM  " : cmd.ExecuteNonQuery()
            ' Makes PRIMARY the default filegroup only when sys.filegroups does not already report
            ' it as the default.
            cmd.CommandText = "IF NOT EXISTS (SELECT name FROM sys.filegroups WHERE is_default=1 AND name = N'PRIMARY') ALTER DATABASE [DB50] MODIFY FILEGROUP [PRIMARY] DEFAULT" : cmd.ExecuteNonQuery()
            cn.Close()
            ' A False result shows the "not imported" message and leaves the Sub. Exceptions
            ' raised inside restauraBase also land in the Catch below.
            If restauraBase(cn.ConnectionString, Application.StartupPath & "\Utilidades") = False Then MsgBox("Importación no realizada", MsgBoxStyle.Information, "Listo") : Exit Sub
        Catch ex As Exception
            MsgBox(ErrorToString())
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Finds or creates an axis (Ejes row) by name, marks it as PME, and links it in EjesEnRel to
    ''' every IdRel from minRel to maxRel inclusive; it returns the axis id. cn must already hold a
    ''' connection string from an earlier call. Example: minRel 2 and maxRel 4 check or insert links
    ''' for IdRel 2, 3 and 4. If minRel is greater than maxRel, no links are touched.
    ''' </summary>
    Public Shared Function insEjePME(ByVal nombre As String, ByVal minRel As Int64, ByVal maxRel As Int64) As Int64
        Dim ide As Int64 = 0
        Try
            cmd.CommandText = "SELECT IdEje FROM Ejes WHERE Nombre = @nombre"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' A missing name makes ExecuteScalar return Nothing, which becomes 0 and selects the
            ' insert branch below.
            ide = cmd.ExecuteScalar
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If ide > 0 Then
            ' Existing axis: this UPDATE and its Open sit outside any Try, so a failure here
            ' propagates to the caller.
            cmd.CommandText = "UPDATE Ejes SET PME = 1 WHERE IdEje = '" & ide.ToString & "' "
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then cn.Close()
            For j As Int64 = minRel To maxRel
                Try
                    cmd.CommandText = "SELECT COUNT(*) FROM EjesEnRel WHERE IdEje = '" & ide.ToString & "' AND IdRel = '" & j.ToString & "'"
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    Dim o As Integer = cmd.ExecuteScalar
                    ' A zero count is turned into an exception so that the Catch inserts the
                    ' missing link. A failing SELECT reaches the same Catch, so both cases end in
                    ' an insert attempt. The connection is still open when the throw happens, and
                    ' the Catch reuses it.
                    If o = 0 Then Throw New System.Exception
                    If cn.State = ConnectionState.Open Then cn.Close()
                Catch v As System.Exception
                    cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES ('" & ide.ToString & "', '" & j.ToString & "')"
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    ' This insert runs inside the Catch, so its own errors are not caught here and
                    ' leave the function.
                    cmd.ExecuteNonQuery()
                    If cn.State = ConnectionState.Open Then cn.Close()
                End Try
            Next
        Else
            ' The new axis is stored with Activo and PME both set to 1. Its id comes from
            ' LastInsertedId and is confirmed by the SELECT that follows. If that read finds no
            ' row, ide becomes 0.
            cmd.CommandText = "INSERT INTO Ejes(Nombre, Activo, PME) VALUES (@nombre,1,1)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            ide = cmd.LastInsertedId
            If cn.State = ConnectionState.Open Then cn.Close()
            cmd.CommandText = "SELECT IdEje FROM Ejes WHERE IdEje = @nuevo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nuevo", ide)
            Try
                cn.Open()
                ide = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
            ' A new axis has no existing links, so each IdRel in the range is inserted without a
            ' check. A failed insert only skips that IdRel.
            For j As Int64 = minRel To maxRel
                Try
                    cmd.CommandText = "INSERT INTO EjesEnRel(IdEje, IdRel) VALUES ('" & ide.ToString & "', '" & j.ToString & "')"
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                End Try
            Next
            Try
                ' Each new axis is also linked to IdArea 1 in RelEjesAreas. Existing axes do not
                ' get this link in this method.
                cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES ('" & ide.ToString & "', '1')"
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
        End If
        Return ide
    End Function

    ''' <summary>
    ''' Same flow as insEjePME, but for skills: Habilidades rows and HabsEnRel links, with the same
    ''' inclusive minRel to maxRel range. It returns nothing and adds no area link.
    ''' </summary>
    Public Shared Sub insHabPME(ByVal nombre As String, ByVal minRel As Int64, ByVal maxRel As Int64)
        Dim ide As Int64 = 0
        Try
            cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE Nombre = @nombre"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ide = cmd.ExecuteScalar
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        If ide > 0 Then
            cmd.CommandText = "UPDATE Habilidades SET PME = 1 WHERE IdHabilidad = '" & ide.ToString & "'"
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then cn.Close()
            For j As Int64 = minRel To maxRel
                Try
                    cmd.CommandText = "SELECT COUNT(*) FROM HabsEnRel WHERE IdHabilidad = '" & ide.ToString & "' AND IdRel = '" & j.ToString & "'"
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    Dim o As Integer = cmd.ExecuteScalar
                    ' As in insEjePME, a zero count is raised as an exception so that the Catch
                    ' inserts the missing HabsEnRel row.
                    If o = 0 Then Throw New System.Exception
                    If cn.State = ConnectionState.Open Then cn.Close()
                Catch v As System.Exception
                    cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES ('" & ide.ToString & "', '" & j.ToString & "')"
                    If cn.State = ConnectionState.Closed Then cn.Open()
                    cmd.ExecuteNonQuery()
                    If cn.State = ConnectionState.Open Then cn.Close()
                End Try
            Next
        Else
            cmd.CommandText = "INSERT INTO Habilidades(Nombre, Activo, PME) VALUES (@nombre,1,1)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            ide = cmd.LastInsertedId
            If cn.State = ConnectionState.Open Then cn.Close()
            cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE IdHabilidad = @nuevo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nuevo", ide)
            Try
                cn.Open()
                ide = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
            For j As Int64 = minRel To maxRel
                Try
                    cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad, IdRel) VALUES ('" & ide.ToString & "', '" & j.ToString & "')"
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Finds or creates an area (Areas row) by name and makes sure RelEjesAreas links it to the
    ''' axis ideje. The link is inserted only when it does not already exist. Like the other PME
    ''' helpers, it uses cn as already configured.
    ''' </summary>
    Public Shared Sub insSEjePME(ByVal nombre As String, ByVal ideje As Int64)
        Dim ida As Int64 = 0
        cmd.CommandText = "SELECT IdArea FROM Areas WHERE Nombre = @nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        Try
            cn.Open()
            ida = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        If ida = 0 Then
            ' There is no Parameters.Clear before this INSERT. The @nombre parameter added for the
            ' lookup is still on cmd and supplies the new area name.
            cmd.CommandText = "INSERT INTO Areas(Nombre) VALUES (@nombre)"
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                ida = cmd.LastInsertedId
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
            cmd.CommandText = "SELECT IdArea FROM Areas WHERE IdArea = @nuevo"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nuevo", ida)
            Try
                cn.Open()
                ' If the INSERT failed, ida is still 0 and this read looks up IdArea 0. The link
                ' below is then attempted with whatever value results.
                ida = CInt(cmd.ExecuteScalar)
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
            cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES ('" & ideje.ToString & "', '" & ida.ToString & "')"
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
        Else
            Dim nx As Integer = 0
            ' Existing area: the link is counted first so that the same axis–area pair is not
            ' inserted twice. If the count query fails, nx stays 0, which also leads to an insert
            ' attempt.
            cmd.CommandText = "SELECT COUNT(*) FROM RelEjesAreas WHERE IdEje = '" & ideje.ToString & "' AND IdArea = '" & ida.ToString & "'"
            Try
                cn.Open()
                nx = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                cn.Close()
            End Try
            If nx = 0 Then
                cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje, IdArea) VALUES ('" & ideje.ToString & "', '" & ida.ToString & "')"
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                End Try
            End If
        End If
    End Sub


    ''' <summary>
    ''' Stores one answer row for question preg of test IdPrueba, with Forma always '1' and the five
    ''' values A to E as given. It uses cn as already configured and ignores insert errors.
    ''' </summary>
    Public Shared Sub INSRespuestasTest(ByVal preg As Int32, ByVal IdPrueba As Int64, ByVal A As Integer, ByVal B As Integer, ByVal C As Integer, ByVal D As Integer, ByVal E As Integer)
        Try
            cmd.CommandText = "INSERT INTO RespuestasTest(IdPrueba, Forma, Pregunta, A, B, C, D, E) VALUES ('" & IdPrueba.ToString & "','1','" & preg.ToString & "','" & A.ToString & "','" & B.ToString & "','" & C.ToString & "','" & D.ToString & "','" & E.ToString & "')"
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stores the axis, sub-axis and skill of one test question. The arguments are not in column
    ''' order: idsubeje goes to IdSubeje, and IdHabs goes to IdHabilidad, the last column.
    ''' </summary>
    Public Shared Sub INSEjesHabsTest(ByVal preg As Int32, ByVal IdPrueba As Int64, ByVal IdEJe As Int64, ByVal IdHabs As Int64, ByVal idsubeje As Int64)
        Try
            cmd.CommandText = "INSERT INTO EjesHabsTest(IdPrueba, Pregunta, IdEje, IdSubeje, IdHabilidad) VALUES ('" & IdPrueba.ToString & "','" & preg.ToString & "','" & IdEJe.ToString & "','" & idsubeje.ToString & "','" & IdHabs.ToString & "')"
            If cn.State = ConnectionState.Closed Then cn.Open()
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Sub

End Class
