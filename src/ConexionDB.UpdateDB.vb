' Upgrades an existing installation in one pass, using the shared cn connection and cmd command of
' ConexionDB for every statement. It adds missing grade rows, replaces each per-topic statement
' RTF file with four copies, and then runs a long sequence of schema changes and seed inserts.
' Each of these steps sits in its own Try, so a table, column or keyed row that already exists
' makes that step fail quietly and the run moves on. That lets the method be rerun on an already
' upgraded database. Failures stop the run with a message only in the grade inserts and in the
' resets of the PME flags on Ejes and Habilidades. The final two flag updates have no handler, so
' their errors reach the caller.
Imports System
Imports MySql
Imports MySql.Data.MySqlClient
Imports System.IO

Partial Public Class ConexionDB
    ''' <summary>
    ''' rutaRTF must end with a path separator, because file names are appended to it by plain
    ''' string concatenation. rutacn is assigned to cn inside the grade block and again at the
    ''' Habilidades reset. The steps in between reuse cn with whatever connection string it already
    ''' holds.
    ''' </summary>
    Public Shared Sub updateDB(ByVal rutaRTF As String, ByVal rutacn As String)
        Dim formasPrueba As Integer = 0
        Dim respuestasPrueba As Integer = 0
        Dim pregc As Integer = 0
        ' Captured once, so every seeded PruebasTest row receives the same Fecha value through the
        ' @A parameter.
        Dim fechadef As Date = DateTime.Now
        Dim idgrupo As String = ""
        ' Only names containing this exact text are processed. The copies made below end in Curr,
        ' SIMCE, PSU or Mini before .rtf, so they never contain it and a rerun does not copy them
        ' again.
        Dim tagenunciado As String = "_EnunciadoPrueba.rtf"
        Dim indextag As Integer = 0
        ' The seven grades are added only when loadGrad returns 12 to 18 rows, and each one only
        ' when it is missing. After they are all added the count is 19, so a rerun skips this block.
        Dim gradCount As Integer = loadGrad(rutacn).Rows.Count
        If gradCount >= 12 And gradCount < 19 Then
            For i = 1 To 7
                Try
                    ' When this block runs, the connection string, the command binding and the
                    ' timeout (in seconds) set here stay on the shared cn and cmd for the rest of
                    ' the method.
                    cn.ConnectionString = rutacn
                    cmd.Connection = cn
                    cmd.CommandTimeout = 999999
                    cmd.CommandText = "INSERT INTO Grados(Nombre) SELECT '" + i.ToString + "° Enseñanza Superior' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM Grados WHERE Nombre = '" + i.ToString + "° Enseñanza Superior')"
                    ' Open only when closed, execute, then close, with the Catch also closing:
                    ' nearly every step below follows this pattern so that a failed statement does
                    ' not leave cn open for the next step.
                    If cn.State = ConnectionState.Closed Then
                        cn.Open()
                    End If
                    cmd.ExecuteNonQuery()
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                    End If
                Catch ex As Exception
                    If cn.State = ConnectionState.Open Then
                        cn.Close()
                    End If
                    ' The first failed grade insert aborts the whole upgrade. Grades already
                    ' inserted stay. For example, a failure at i = 4 leaves 15 rows, so a rerun
                    ' adds only the grades still missing.
                    MsgBox("Error: " & ErrorToString(), 64, "Error")
                    Exit Sub
                End Try
            Next
        End If
        Try
            ' GetFiles returns an array built before any copy is made, so files created inside the
            ' loop are not visited by it.
            Dim di As New IO.DirectoryInfo(rutaRTF)
            Dim aryFi As IO.FileInfo() = di.GetFiles("*.rtf")
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                indextag = fi.Name.IndexOf(tagenunciado)
                If Not indextag = -1 Then
                    ' The topic id is the text before the first underscore, converted implicitly
                    ' to Long. '25_EnunciadoPrueba.rtf' gives 25, while '007_EnunciadoPrueba.rtf'
                    ' gives 7, so its copies are named 7_EnunciadoPruebaCurr.rtf and so on. A
                    ' prefix that is not numeric throws; the outer Catch reports it, and the
                    ' remaining files are not scanned.
                    Dim idTemaaux As Long = fi.Name.Substring(0, fi.Name.IndexOf("_"))
                    ' The third argument True overwrites an existing file of the same name, so a
                    ' tagged original found on a later run replaces the four earlier copies.
                    System.IO.File.Copy(fi.FullName, rutaRTF + idTemaaux.ToString + "_EnunciadoPruebaCurr.rtf", True)
                    System.IO.File.Copy(fi.FullName, rutaRTF + idTemaaux.ToString + "_EnunciadoPruebaSIMCE.rtf", True)
                    System.IO.File.Copy(fi.FullName, rutaRTF + idTemaaux.ToString + "_EnunciadoPruebaPSU.rtf", True)
                    System.IO.File.Copy(fi.FullName, rutaRTF + idTemaaux.ToString + "_EnunciadoPruebaMini.rtf", True)
                    ' The original is removed only after all four copies succeed. If the delete
                    ' fails, the file is kept silently, and because it still carries the tag, the
                    ' next run copies it again.
                    Try
                        System.IO.File.Delete(fi.FullName)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
            ' A file error is reported, but the method goes on to the database steps.
            MsgBox("Error: " & ErrorToString(), 64, "Error")
        End Try
        Try
            ' Bracketed names, ALTER COLUMN, IDENTITY and IDENTITY_INSERT in this method are SQL
            ' Server (T-SQL) syntax. Both widenings share one Try, so a failure on Temas also
            ' skips PreguntasEncuestaBase, and the error is swallowed.
            cmd.CommandText = "ALTER TABLE [Temas] ALTER COLUMN [Nombre] varchar(500)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            cmd.CommandText = "ALTER TABLE [PreguntasEncuestaBase] ALTER COLUMN [Nombre] varchar(500)"
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' Each CREATE TABLE has its own Try: when the table already exists the error is
            ' swallowed and cn is closed, letting a rerun continue. IdPrueba is an identity column
            ' here, which is why seeding it with fixed ids below needs IDENTITY_INSERT.
            cmd.CommandText = "CREATE TABLE PruebasTest (IdPrueba bigint IDENTITY PRIMARY KEY , Nombre nvarchar(200) UNIQUE,  Fecha datetime NOT NULL, PregC int NOT NULL, PregA int NOT NULL, Formas int NOT NULL, NotaMin int NOT NULL, P4 int NOT NULL, P7 int NOT NULL, Des int NOT NULL, Priv bit NOT NULL, Activo bit NOT NULL DEFAULT '1')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE ResultadosTest (IdPrueba bigint NOT NULL , IdAlumno bigint NOT NULL, Forma int NOT NULL, Respuesta nvarchar(180) NOT NULL, B int NOT NULL, M int NOT NULL, O int NOT NULL, PB int NOT NULL, Nota real NOT NULL, Fecha datetime NOT NULL)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE RespuestasTest (IdPrueba bigint NOT NULL , Forma int NOT NULL, Pregunta int NOT NULL, A int NULL, B int NULL, C int NULL, D int NULL, E int NULL)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE EjesHabsTest (IdPrueba bigint NOT NULL , Pregunta int NOT NULL, IdEje bigint NULL DEFAULT '1', IdSubeje bigint NULL DEFAULT '1', IdHabilidad bigint NULL DEFAULT '1')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE DetalleAlumnoTest (IdPrueba bigint NULL , IdAlumno bigint NULL, Tipo int NULL, Id bigint NULL, B int NULL, T int NULL)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' The fixed ids 1 to 8 inserted below match the PruebasTest ids they are paired with
            ' in RelTest.
            cmd.CommandText = "CREATE TABLE TipoTest (IdTipoTest bigint IDENTITY PRIMARY KEY , Nombre nvarchar(200) UNIQUE)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' On success this leaves cn open. Each insert that follows repeats the SET in its own
            ' batch, so it still works if cn had to be reopened. The three-part name ties these
            ' statements to a database named DB50.
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' Explicit values in an identity column need IDENTITY_INSERT on for the session. On a
            ' rerun the duplicate primary key makes the insert fail. The empty Catch does not
            ' close cn, so the remaining inserts keep using the open connection.
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (1,'Habilidades de Estudio')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (2,'Manejo del Tiempo')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (3,'Manejo de Conflictos')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (4,'Escucha Activa')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (5,'Trabajo en Equipo')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (6,'Habilidades de Estudio(ORGANIZACIÓN)')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (7,'Habilidades de Estudio(TÉCNICAS)')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[TipoTest] ON;INSERT INTO TipoTest(IdTipoTest,Nombre) VALUES (8,'Habilidades de Estudio(MOTIVACIÓN)')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Closes the connection that stayed open across the eight TipoTest inserts.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        Try
            cmd.CommandText = "CREATE TABLE RelTest (IdPrueba bigint NULL, IdTipoTest bigint NULL)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' Each seeded test sits in a single Try. If its PruebasTest row already exists, the
            ' insert fails and the per-question rows and the RelTest link after it are skipped, so
            ' a rerun adds no duplicates. Activo, the one column not listed, takes its default of
            ' 1.
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('1','Habilidades de Estudio',@A, '60', '0', '1', '1', '60', '100','0', '0')"
            ' cmd is shared, so parameters left by earlier statements are cleared before @A is
            ' added; @A stays on cmd afterwards.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            ' The loop bound equals the PregC value inserted just above (60 here), so each helper
            ' is called once for every i from 1 to 60 with test id 1. In this test every call
            ' passes the five trailing values 1,0,0,0,0.
            For i = 1 To 60
                INSRespuestasTest(i, 1, 1, 0, 0, 0, 0)
                INSEjesHabsTest(i, 1, 1, 1, 1)
            Next
            ' Links the test to the TipoTest row with the same id. The open check is repeated
            ' because the helper calls in the loop may leave cn closed.
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('1','1')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('2','Manejo de Tiempo',@A, '20', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            ' Same shape with PregC 20. Every row passes the ascending values 0,1,2,3,4 instead of
            ' test 1's 1,0,0,0,0.
            For i = 1 To 20
                INSRespuestasTest(i, 2, 0, 1, 2, 3, 4)
                INSEjesHabsTest(i, 2, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('2','2')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('3','Manejo de Conflictos',@A, '30', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            ' PregC 30, and every row passes 1,0,0,0,0.
            For i = 1 To 30
                INSRespuestasTest(i, 3, 1, 0, 0, 0, 0)
                INSEjesHabsTest(i, 3, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('3','3')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('4','Escucha Activa',@A, '15', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            For i = 1 To 15
                ' Six of the 15 rows (3, 4, 6, 7, 10 and 13) pass the descending values 3,2,1,0,0.
                ' The other nine pass 0,1,2,3,0.
                If i = 3 Or i = 4 Or i = 6 Or i = 7 Or i = 10 Or i = 13 Then
                    INSRespuestasTest(i, 4, 3, 2, 1, 0, 0)
                Else
                    INSRespuestasTest(i, 4, 0, 1, 2, 3, 0)
                End If
                INSEjesHabsTest(i, 4, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('4','4')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('5','Trabajo en Equipo',@A, '15', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            For i = 1 To 15
                ' All 15 rows pass 3,2,1,0,0, the pattern used only for the six listed rows of
                ' test 4.
                INSRespuestasTest(i, 5, 3, 2, 1, 0, 0)
                INSEjesHabsTest(i, 5, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('5','5')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('6','Habilidades de Estudio(ORGANIZACIÓN)',@A, '20', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            ' Tests 6, 7 and 8 share the same layout: PregC 20, with 1,0,0,0,0 for every row.
            For i = 1 To 20
                INSRespuestasTest(i, 6, 1, 0, 0, 0, 0)
                INSEjesHabsTest(i, 6, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('6','6')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('7','Habilidades de Estudio(TÉCNICAS)',@A, '20', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            For i = 1 To 20
                INSRespuestasTest(i, 7, 1, 0, 0, 0, 0)
                INSEjesHabsTest(i, 7, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('7','7')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        Try
            cmd.CommandText = "SET IDENTITY_INSERT [DB50].[dbo].[PruebasTest] ON;INSERT INTO PruebasTest(IdPrueba,Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4 , P7 , Des , Priv) VALUES ('8','Habilidades de Estudio(MOTIVACIÓN)',@A, '20', '0', '1', '1', '60', '100','0', '0')"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@A", fechadef)
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            For i = 1 To 20
                INSRespuestasTest(i, 8, 1, 0, 0, 0, 0)
                INSEjesHabsTest(i, 8, 1, 1, 1)
            Next
            cmd.CommandText = "INSERT INTO RelTest(IdPrueba, IdTipoTest) VALUES ('8','8')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        ' Closes the connection left open by the last seeding block, since those blocks do not
        ' close it on success or failure.
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        Try
            ' The PME tables repeat most columns of the matching Test tables but without NOT NULL.
            ' PruebasPME adds IdEnsayo, Medicion, IdRel and IdProfesor and has no Activo column.
            cmd.CommandText = "CREATE TABLE PruebasPME (IdPrueba bigint IDENTITY PRIMARY KEY, Nombre nvarchar(1000) UNIQUE, IdEnsayo int, Medicion int, IdRel int, IdProfesor int, Fecha datetime, NotaMin int, P4 int, P7 int, Des int, Priv bit, Formas int, pregc int, prega int)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE RespuestasPME (IdPrueba bigint , Forma int, Pregunta int,A int, B int, C int, D int, E int)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE ResultadosPME (IdPrueba bigint , IdAlumno bigint,Forma int,Respuesta nvarchar(180),B int,M int, O int,PB int,Nota real,Fecha datetime)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            cmd.CommandText = "CREATE TABLE DetalleAlumnoPME (IdPrueba bigint , IdAlumno bigint,Tipo int,Id bigint,B int,T int)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' No ids are inserted into this table explicitly, so unlike TipoTest it needs no
            ' IDENTITY_INSERT.
            cmd.CommandText = "CREATE TABLE EnsayosPME (IdEnsayo bigint IDENTITY PRIMARY KEY , Nombre nvarchar(1000) UNIQUE)"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' On a freshly created table, identity numbering gives these eight names the ids 1 to
            ' 8 in this order, from Lenguaje y Comunicación as 1 to Formación Ciud. 2 as 8. They
            ' share one Try, so on a rerun the first insert fails on the UNIQUE Nombre and the
            ' other seven are skipped with it.
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Lenguaje y Comunicación')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Matemáticas')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Historia, Geografía y Cs. Sociales')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Formación Ciudadana')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Ciencias Naturales')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Comprensión Lectora')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Resolución de Problemas')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            cmd.CommandText = "INSERT INTO EnsayosPME(Nombre) VALUES ('Formación Ciud. 2')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' Unlike EjesHabsTest, the three id columns here are int rather than bigint.
            cmd.CommandText = "CREATE TABLE EjesHabsPME (IdPrueba bigint , Pregunta int, IdEje int default '1',IdSubeje int default '1', IdHabilidad int default '1')"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' In SQL Server, adding a nullable column with a DEFAULT leaves existing rows NULL
            ' unless WITH VALUES is given. That is why the UPDATE below sets every row. If the
            ' column already exists, this step fails quietly.
            cmd.CommandText = "ALTER TABLE Ejes ADD PME bit DEFAULT 'FALSE' "
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' Resets every axis row, including any flagged on an earlier run. If this fails, the
            ' method shows the error and stops before any axis is inserted.
            cmd.CommandText = "UPDATE Ejes SET PME = 'FALSE'"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            MsgBox("Error: " & ErrorToString(), 64, "Error")
            Exit Sub

        End Try
        Dim idx As Long = 0
        ' insEjePME returns a Long that is kept in idx. The first twelve calls discard it. From
        ' the fourth group on, each returned value is passed to the insSEjePME calls right after
        ' it, so a sub-axis call must stay directly below its parent call. All calls in a group
        ' share the same two numeric arguments, such as 57 and 62 here.
        idx = insEjePME("Número y Operaciones", 57, 62)
        idx = insEjePME("Patrones y Álgebra", 57, 62)
        idx = insEjePME("Geometría", 57, 62)
        idx = insEjePME("Medición", 57, 62)
        idx = insEjePME("Datos y Probabilidades", 57, 62)

        idx = insEjePME("Historia", 33, 38)
        idx = insEjePME("Geografía", 33, 38)
        idx = insEjePME("Formación Ciudadana", 33, 38)

        idx = insEjePME("Ciencias de la vida", 11, 16)
        idx = insEjePME("Ciencias de la vida: Cuerpo humano y salud", 11, 16)
        idx = insEjePME("Ciencias Físicas y Químicas", 11, 16)
        idx = insEjePME("Ciencias de la Tierra y el Universo", 11, 16)

        idx = insEjePME("Comprensión de la información y los procesos sociales", 39, 44)
        insSEjePME("Identifica información", idx)
        insSEjePME("Comprende procesos", idx)
        idx = insEjePME("Comunicación y valoración de los derechos y deberes ciudadanos", 39, 44)
        insSEjePME("Comunica posiciones", idx)
        insSEjePME("Valora", idx)
        idx = insEjePME("Evaluación y participación en una sociedad plural", 39, 44)
        insSEjePME("Evalúa", idx)
        insSEjePME("Participa activamente", idx)

        idx = insEjePME("Lectura de Variedad deTextos", 53, 56)
        insSEjePME("Lee comprensivamente", idx)
        idx = insEjePME("Extracción de Información", 53, 56)
        insSEjePME("Extrae información explícita", idx)
        insSEjePME("Extrae información implícita", idx)
        idx = insEjePME("Construcción de significado", 53, 56)
        insSEjePME("Interpreta lo leído (infiere)", idx)
        idx = insEjePME("Evaluación", 53, 56)
        ' 'Evalúa' is added a second time here. It gets a different parent idx than the one under
        ' the third group of 39 and 44.
        insSEjePME("Evalúa", idx)
        idx = insEjePME("Incremento de vocabulario", 53, 56)
        insSEjePME("Incrementa vocabulario", idx)

        idx = insEjePME("Extracción de la información", 65, 68)
        insSEjePME("Selecciona información", idx)
        insSEjePME("Realiza Inferencias", idx)
        idx = insEjePME("Procesamiento de la información", 65, 68)
        insSEjePME("Organiza la información", idx)
        insSEjePME("Representa la información", idx)
        idx = insEjePME("Incremento de lenguaje disciplinario", 65, 68)
        insSEjePME("Utiliza lenguaje disciplinario", idx)
        idx = insEjePME("Argumentación", 65, 68)
        insSEjePME("Fundamenta posibles respuestas", idx)
        insSEjePME("Elabora estrategias de solución", idx)
        insSEjePME("Evalúa y argumenta la respuesta", idx)

        Try
            ' Same pattern as the Ejes column: existing rows get NULL, so the UPDATE below sets
            ' them, and an existing column makes this step fail quietly.
            cmd.CommandText = "ALTER TABLE Habilidades ADD PME bit DEFAULT 'FALSE' "
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Try
            ' The connection string, command binding and timeout are reassigned here, as in the
            ' grade block. A failure of this reset stops the method before insHabPME adds any
            ' skill.
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "UPDATE Habilidades SET PME = 'FALSE'"
            If cn.State = ConnectionState.Closed Then
                cn.Open()
            End If
            cmd.ExecuteNonQuery()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            MsgBox("Error: " & ErrorToString(), 64, "Error")
            Exit Sub
        End Try

        ' Each call passes a name and two numbers, and the first passes the same value twice (45,
        ' 45). No return value is kept, unlike insEjePME.
        insHabPME("Desarrollo de destrezas de lectura inicial", 45, 45)
        insHabPME("Reflexión sobre el texto", 45, 50)
        insHabPME("Extracción de información explícita", 45, 50)
        insHabPME("Extracción de información implícita", 45, 50)
        insHabPME("Reconocimiento de Funciones gramaticales y usos ortográficos", 46, 50)
        insHabPME("Reflexión sobre el contenido", 49, 50)
        ' These two updates have no Try, so an error reaches the caller and the success message is
        ' never shown. After the blanket resets above, they set PME to TRUE on the row with id 1
        ' in Ejes and in Habilidades.
        cmd.CommandText = "UPDATE Ejes SET PME = 'TRUE' WHERE IdEje = '1' "
        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If
        cmd.ExecuteNonQuery()
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        cmd.CommandText = "UPDATE Habilidades SET PME = 'TRUE' WHERE IdHabilidad = '1' "
        If cn.State = ConnectionState.Closed Then
            cn.Open()
        End If
        cmd.ExecuteNonQuery()
        If cn.State = ConnectionState.Open Then
            cn.Close()
        End If
        ' Shown whenever the last two updates succeed, including runs where earlier steps failed
        ' silently. Style 64 is MsgBoxStyle.Information.
        MsgBox("Actualización realizada con éxito", 64, "Listo")
        ' Leaves the shared command with the long timeout for whatever uses cmd next.
        cmd.CommandTimeout = 999999
    End Sub
End Class
