' Brings an existing MySQL database up to a newer schema and seeds PTU reference data through the
' connection string passed in. One connection and one command are reused: each step reassigns the
' connection string, replaces the command text, opens, executes a statement or semicolon-separated
' batch, and closes in both the success and Catch paths. Errors are caught per step and the
' sequence continues, so a step whose tables or columns already exist fails without stopping the
' rest. Afterwards four PTU ensayos are created, each followed by its ejes and habilidades, and
' for Ciencias by areas under each eje.
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient
Imports System.Drawing.Printing

Partial Public Class ConexionDB

    ''' <summary>
    ''' rutacn is the full MySQL connection string for every step, including the helper calls at the
    ''' end. Only the five SQL steps sit inside Try blocks; the call to updateDB33333 and the
    ''' seeding code after the last Try are not wrapped, so an exception raised there leaves this
    ''' method.
    ''' </summary>
    Public Shared Sub updateDB2(ByVal rutacn As String)
        ' These two objects serve all five SQL steps. Each step closes the connection on both the
        ' success and the error path, so the next step can reassign ConnectionString and open it
        ' again.
        Dim cnSQL As New MySqlConnection()
        Dim cmdSQL As New MySqlCommand()
        Dim daSQL As New MySqlDataAdapter()
        Dim result As Integer
        'TALNEVIO UNIVERSITARIO

        cnSQL.ConnectionString = rutacn
        cmdSQL.Connection = cnSQL
        ' The timeout is in seconds and applies to each execution of this shared command, so
        ' long-running DDL batches are not cut off on the client side.
        cmdSQL.CommandTimeout = 999999
        ' This is a plain CREATE TABLE with no IF NOT EXISTS. When PruebasBase already exists the
        ' statement fails, the Catch discards the error, and the method goes on to the next step.
        ' The trailing CRLF and empty string add only whitespace.
        cmdSQL.CommandText = "CREATE TABLE `PruebasBase` (" & Chr(13) & Chr(10) &
            "  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT," & Chr(13) & Chr(10) &
            "  `Nombre` varchar(200) NOT NULL," & Chr(13) & Chr(10) &
            "  `IdRel` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
            "  `IdProfesor` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
            "  `Fecha` datetime NOT NULL," & Chr(13) & Chr(10) &
            "  `PregC` int(11) NOT NULL," & Chr(13) & Chr(10) &
            "  `Priv` tinyint(1) DEFAULT '0'," & Chr(13) & Chr(10) &
            "  `Activo` tinyint(1) DEFAULT '1'," & Chr(13) & Chr(10) &
            "  `NAlt` int(11) DEFAULT NULL," & Chr(13) & Chr(10) &
            "  `Institucional` bigint(20) NOT NULL DEFAULT '-1'," & Chr(13) & Chr(10) &
            "  PRIMARY KEY (`IdPrueba`)," & Chr(13) & Chr(10) &
            "  UNIQUE KEY `UQ__PruebasDiag__00000000000000AB` (`Nombre`)" & Chr(13) & Chr(10) &
            ") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
""
        ' No parameter placeholders appear in any of the command texts. Clearing the collection
        ' keeps the command free of parameters before each execution.
        cmdSQL.Parameters.Clear()
        Try
            ' Open is inside the Try, so a bad connection string or an unreachable server is
            ' handled the same way as a failing statement.
            cnSQL.Open()
            result = cmdSQL.ExecuteNonQuery
            cnSQL.Close()

        Catch ex As Exception
            ' Closing a connection that never opened raises no error, so this one Catch handles
            ' failures from both Open and ExecuteNonQuery.
            cnSQL.Close()
        Finally

        End Try

        'RESULTADOS BASE
        cnSQL.ConnectionString = rutacn
        cmdSQL.Connection = cnSQL
        cmdSQL.CommandTimeout = 999999
        ' The table has neither a primary key nor a unique key, so it does not block repeated
        ' IdPrueba and IdAlumno pairs. Like PruebasBase, it is created without IF NOT EXISTS, so a
        ' rerun fails here without any message.
        cmdSQL.CommandText = "CREATE TABLE `ResultadosBase` (" & Chr(13) & Chr(10) &
        "  `IdPrueba` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
        "  `IdAlumno` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
        "  `Respuesta` varchar(600) NOT NULL," & Chr(13) & Chr(10) &
        "  `Fecha` datetime NOT NULL" & Chr(13) & Chr(10) &
        ") ENGINE=InnoDB DEFAULT CHARSET=latin1;"
        cmdSQL.Parameters.Clear()
        Try
            cnSQL.Open()
            result = cmdSQL.ExecuteNonQuery
            cnSQL.Close()

        Catch ex As Exception
            cnSQL.Close()
        Finally

        End Try

        'Tablas Universitario
        cnSQL.ConnectionString = rutacn
        cmdSQL.Connection = cnSQL
        cmdSQL.CommandTimeout = 999999
        ' Inside each definition the pieces are joined without line breaks, and the leading spaces
        ' in each piece keep the tokens apart. Statements are separated by a semicolon followed by
        ' CRLF. All seven tables use IF NOT EXISTS, so a rerun leaves the existing tables and
        ' their rows as they are and goes on to the final INSERT. That INSERT has no existence
        ' check, and any error it raises is discarded by the Catch.
        cmdSQL.CommandText = "CREATE TABLE IF NOT EXISTS `EjesHabsUniversitario` (" &
"  `IdPrueba` bigint(20) NOT NULL," &
"  `Pregunta` int(11) NOT NULL," &
"  `IdEje` bigint(20) DEFAULT '1'," &
"  `IdArea` bigint(20) DEFAULT '1'," &
"  `IdHabilidad` bigint(20) DEFAULT '1'," &
"  `IdOAH` bigint(20) NOT NULL DEFAULT '1'," &
"  `IndicadorOAH` bigint(20) NOT NULL DEFAULT '1'," &
"  PRIMARY KEY (`IdPrueba`,`Pregunta`)" &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `EjesUniversitario` (" &
"  `IdEjes` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Visible` tinyint(1) NOT NULL DEFAULT '1'," &
"  `IdRel` bigint(20) NOT NULL," &
"  PRIMARY KEY (`IdEjes`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `AreasUniversitario` (" &
"  `IdArea` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Visible` tinyint(1) NOT NULL DEFAULT '1'," &
"  `IdEjes` bigint(20) NOT NULL," &
"  PRIMARY KEY (`IdArea`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `HabilidadesUniversitario` ( `IdHabilidades` bigint(20) NOT NULL AUTO_INCREMENT," &
" `Nombre` varchar(200) NOT NULL," &
"  `Visible` tinyint(1) DEFAULT '1'," &
"  `IdRel` bigint(20) NOT NULL," &
" PRIMARY KEY (`IdHabilidades`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `OAHUniversitario` (" &
"  `IdOAH` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Detalle` varchar(1500) NOT NULL DEFAULT ' '," &
"  `Visible` tinyint(1) NOT NULL DEFAULT '1'," &
"  `IdHabilidad` bigint(20) NOT NULL," &
"  PRIMARY KEY (`IdOAH`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `PruebasUniversitario` (" &
"  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `IdRel` bigint(20) NOT NULL," &
"  `IdProfesor` bigint(20) NOT NULL," &
"  `Fecha` datetime NOT NULL," &
"  `PregC` int(11) NOT NULL," &
"  `PregA` int(11) NOT NULL," &
"  `Formas` int(11) NOT NULL," &
"  `NotaMin` int(11) NOT NULL," &
"  `P4` int(11) NOT NULL," &
"  `P7` int(11) NOT NULL," &
"  `Des` int(11) NOT NULL," &
"  `Priv` tinyint(1) DEFAULT '0'," &
"  `Activo` tinyint(1) DEFAULT '1'," &
"  `PDF1` longblob," &
"  `PDF2` longblob," &
"  `PDF3` longblob," &
"  `PDF4` longblob," &
"  `NAlt` int(11) DEFAULT NULL," &
"  `BasePreg` tinyint(1) NOT NULL DEFAULT '0'," &
"  `AplicableWeb` tinyint(1) NOT NULL DEFAULT '0'," &
"  `Institucional` bigint(20) NOT NULL DEFAULT '-1'," &
"  PRIMARY KEY (`IdPrueba`)," &
"  UNIQUE KEY `UQ__PruebasDiag__00000000000000AB` (`Nombre`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE IF NOT EXISTS `RespuestasUniversitario` (" &
"  `IdPrueba` bigint(20) NOT NULL," &
"  `Forma` int(11) NOT NULL," &
"  `Pregunta` int(11) NOT NULL," &
"  `A` int(11) DEFAULT '0'," &
"  `B` int(11) DEFAULT '0'," &
"  `C` int(11) DEFAULT '0'," &
"  `D` int(11) DEFAULT '0'," &
"  `E` int(11) DEFAULT '0'" &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"INSERT INTO TipoAsignatura (IdTipo,Nombre) VALUES (3, 'Universitaria');" &
""
        cmdSQL.Parameters.Clear()
        Try
            cnSQL.Open()
            ' MySQL runs this batch one statement at a time and stops at the first failure. A
            ' table that already exists is skipped, so the tables after it and the TipoAsignatura
            ' row are still created. The tables created before a failure remain, because DDL commits
            ' implicitly.
            result = cmdSQL.ExecuteNonQuery
            cnSQL.Close()

        Catch ex As Exception
            cnSQL.Close()
        Finally

        End Try
        cnSQL.ConnectionString = rutacn
        cmdSQL.Connection = cnSQL
        cmdSQL.CommandTimeout = 999999
        ' A single ALTER adds the three nullable TEXT columns, each placed after the previous one,
        ' so the column order becomes Activo, ApellidoP, ApellidoM, Nombres. Because this is one
        ' statement, one column that already exists makes the whole ALTER fail, none of the three
        ' is added, and the Catch discards the error.
        cmdSQL.CommandText = "ALTER TABLE `Alumnos` " & Chr(13) & Chr(10) &
"ADD COLUMN `ApellidoP` TEXT NULL AFTER `Activo`," & Chr(13) & Chr(10) &
"ADD COLUMN `ApellidoM` TEXT NULL AFTER `ApellidoP`," & Chr(13) & Chr(10) &
"ADD COLUMN `Nombres` TEXT NULL AFTER `ApellidoM`;" &
""
        cmdSQL.Parameters.Clear()
        Try
            cnSQL.Open()
            result = cmdSQL.ExecuteNonQuery
            cnSQL.Close()

        Catch ex As Exception
            cnSQL.Close()
        Finally

        End Try

        ' Runs at this point in the sequence, after the Alumnos columns step and before any PTU
        ' table is created, with the same connection string. This method's connection is closed
        ' while it runs.
        updateDB33333(rutacn)
        'PTU
        cnSQL.ConnectionString = rutacn
        cmdSQL.Connection = cnSQL
        cmdSQL.CommandTimeout = 999999
        ' Unlike the Universitario batch, these CREATE TABLE statements have no IF NOT EXISTS. On
        ' a database that already has AnnoPTU the first statement fails, and the batch stops there
        ' before reaching any later PTU table. EjesPTU and HabilidadesPTU are each created and
        ' then altered in the same batch, which puts IdEnsayo after Visible. Each ALTER must
        ' therefore stay after its CREATE.
        cmdSQL.CommandText = Chr(13) & Chr(10) &
                              Chr(13) & Chr(10) &
           "CREATE TABLE `AnnoPTU` (" &
"  `IdEnsayo` bigint(20) NOT NULL," &
"  `Anno` int(11) NOT NULL," &
"  `PC` int(11) NOT NULL," &
"  `PS` int(11) NOT NULL," &
"  `P` int(11) NOT NULL" &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `AreasPTU` (" &
"  `IdArea` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Visible` tinyint(1) NOT NULL DEFAULT 1, `IdEjes` BIGINT(20) NOT NULL, " &
" PRIMARY KEY (`IdArea`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `DetalleAlumnoPTU` (" &
"  `IdPrueba` bigint(20) NOT NULL," &
"  `IdAlumno` bigint(20) NOT NULL," &
"  `Tipo` int(11) NOT NULL," &
"  `Id` bigint(20) NOT NULL," &
"  `B` decimal(65,2) NOT NULL," &
"  `T` decimal(65,2) NOT NULL" &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `DistEjesPTU` (" &
"  `IdEnsayo` bigint(20) NOT NULL," &
"  `Pregunta` int(11) NOT NULL," &
"  `IdEje` bigint(20) NOT NULL," &
"  `IdArea` bigint(20) NOT NULL," &
"  PRIMARY KEY (`IdEnsayo`,`Pregunta`)" &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `EjesPTU` (" &
"  `IdEjes` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Visible` tinyint(1) NOT NULL DEFAULT 1," &
"  PRIMARY KEY (`IdEjes`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"ALTER TABLE `EjesPTU` ADD COLUMN `IdEnsayo` BIGINT(20) NOT NULL AFTER `Visible`;" & Chr(13) & Chr(10) &
"CREATE TABLE `EnsayosPTU` (" &
"  `IdEnsayo` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `NumPreg` int(11) NOT NULL," &
"  PRIMARY KEY (`IdEnsayo`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `OAHPTU` (" &
"  `IdOAH` bigint(20) NOT NULL AUTO_INCREMENT," &
"  `Nombre` varchar(200) NOT NULL," &
"  `Detalle` varchar(1500) NOT NULL," &
"  `Visible` tinyint(1) NOT NULL DEFAULT 1,`IdHabilidad` bigint(20) NOT NULL, " &
" PRIMARY KEY (`IdOAH`)" &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `HabilidadesPTU` (" & Chr(13) & Chr(10) &
"  `IdHabilidades` bigint(20) NOT NULL AUTO_INCREMENT," & Chr(13) & Chr(10) &
"  `Nombre` varchar(200) NOT NULL," & Chr(13) & Chr(10) &
"  `Visible` tinyint(1) DEFAULT 1," & Chr(13) & Chr(10) &
"  PRIMARY KEY (`IdHabilidades`)" & Chr(13) & Chr(10) &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"ALTER TABLE `HabilidadesPTU` " & Chr(13) & Chr(10) &
"ADD COLUMN `IdEnsayo` BIGINT(20) NOT NULL AFTER `Visible`;" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
"CREATE TABLE `PruebasPTU` (" & Chr(13) & Chr(10) &
"  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT," & Chr(13) & Chr(10) &
"  `Nombre` varchar(200) NOT NULL," & Chr(13) & Chr(10) &
"  `IdEnsayo` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `IdProfesor` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `Fecha` datetime NOT NULL," & Chr(13) & Chr(10) &
"  `Formas` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `NotaMin` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `P4` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `P7` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `Anno` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `PregME` int(11) DEFAULT 0," & Chr(13) & Chr(10) &
"  `Priv` tinyint(1) DEFAULT 0," & Chr(13) & Chr(10) &
"  `Activo` tinyint(1) DEFAULT 1," & Chr(13) & Chr(10) &
"  `PDF1` longblob DEFAULT NULL," & Chr(13) & Chr(10) &
"  `PDF2` longblob DEFAULT NULL," & Chr(13) & Chr(10) &
"  `PDF3` longblob DEFAULT NULL," & Chr(13) & Chr(10) &
"  `PDF4` longblob DEFAULT NULL," & Chr(13) & Chr(10) &
"  `NAlt` int(11) NOT NULL DEFAULT 5," & Chr(13) & Chr(10) &
"  `BasePreg` tinyint(1) NOT NULL DEFAULT 0," & Chr(13) & Chr(10) &
"  `AplicableWeb` tinyint(1) DEFAULT 0," & Chr(13) & Chr(10) &
"  `Institucional` bigint(20) NOT NULL DEFAULT -1," & Chr(13) & Chr(10) &
"  PRIMARY KEY (`IdPrueba`)" & Chr(13) & Chr(10) &
") ENGINE=InnoDB AUTO_INCREMENT=1 DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `RespuestasPTU` (" & Chr(13) & Chr(10) &
"  `IdPrueba` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `Forma` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `Pregunta` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `A` int(11) DEFAULT 0," & Chr(13) & Chr(10) &
"  `B` int(11) DEFAULT 0," & Chr(13) & Chr(10) &
"  `C` int(11) DEFAULT 0," & Chr(13) & Chr(10) &
"  `D` int(11) DEFAULT 0," & Chr(13) & Chr(10) &
"  `E` int(11) DEFAULT 0" & Chr(13) & Chr(10) &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) &
"CREATE TABLE `ResultadosPTU` (" & Chr(13) & Chr(10) &
"  `IdPrueba` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `IdAlumno` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `Forma` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `Respuesta` varchar(600) NOT NULL," & Chr(13) & Chr(10) &
"  `B` decimal(65,2) NOT NULL," & Chr(13) & Chr(10) &
"  `M` decimal(65,2) NOT NULL," & Chr(13) & Chr(10) &
"  `O` decimal(65,2) NOT NULL," & Chr(13) & Chr(10) &
"  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00," & Chr(13) & Chr(10) &
"  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00," & Chr(13) & Chr(10) &
"  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00," & Chr(13) & Chr(10) &
"  `Nota` float(3,2) NOT NULL," & Chr(13) & Chr(10) &
"  `PC` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `PS` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `P` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `Fecha` datetime NOT NULL" & Chr(13) & Chr(10) &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
"CREATE TABLE `DistEnsayosPTU` (" & Chr(13) & Chr(10) &
"  `IdEnsayo` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `IdRel` bigint(20) NOT NULL" & Chr(13) & Chr(10) &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
"CREATE TABLE `EjesHabsPTU` (" & Chr(13) & Chr(10) &
"  `IdPrueba` bigint(20) NOT NULL," & Chr(13) & Chr(10) &
"  `Pregunta` int(11) NOT NULL," & Chr(13) & Chr(10) &
"  `IdEje` bigint(20) DEFAULT 1," & Chr(13) & Chr(10) &
"  `IdArea` bigint(20) DEFAULT 1," & Chr(13) & Chr(10) &
"  `IdHabilidad` bigint(20) DEFAULT 1," & Chr(13) & Chr(10) &
"  `IdOAH` bigint(20) NOT NULL DEFAULT 1," & Chr(13) & Chr(10) &
"  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1," & Chr(13) & Chr(10) &
"  PRIMARY KEY (`IdPrueba`,`Pregunta`)" & Chr(13) & Chr(10) &
") ENGINE=InnoDB DEFAULT CHARSET=latin1;" & Chr(13) & Chr(10) & Chr(13) & Chr(10) &
""
        cmdSQL.Parameters.Clear()
        Try
            cnSQL.Open()
            result = cmdSQL.ExecuteNonQuery
            cnSQL.Close()

        Catch ex As Exception
            ' This is the only step that reports a failure. With no argument, ErrorToString
            ' returns the text of the error the Catch placed in Err. Execution still continues
            ' into the seeding below whether the batch succeeded or not.
            MsgBox("Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cnSQL.Close()
        Finally
        End Try
        'COMPRENSIÓN LECTORA
        Dim dtDistPos3 As New DataTable
        Dim xId3 As Integer
        ' Columns.Add with no arguments creates one column with a default name. Each Rows.Add then
        ' supplies a row whose first item receives a value. For Comprensión lectora the table
        ' holds a single row containing 6.
        dtDistPos3.Columns.Add()
        dtDistPos3.Rows.Add()

        dtDistPos3.Rows(0).Item(0) = 6

        ' The Integer result is the parent Id for the ejes and habilidades below. Only a positive
        ' result lets them be added; zero or a negative value skips all of this ensayo's children.
        xId3 = addEnsayosSinConv(rutacn, "COMPRENSIÓN LECTORA", 1, 1, dtDistPos3, "PTU")
        If xId3 > 0 Then
            Dim dsId3 As Integer

            dsId3 = addEjePTU(rutacn, "Lectura", xId3)
            dsId3 = addEjePTU(rutacn, "Comprensión", xId3)

            ' The habilidades, like the ejes, are attached to the ensayo Id xId3, so they do not
            ' depend on any eje added above.
            dsId3 = addHabilidadPTU(rutacn, "Reconocer-Identificar", xId3)
            dsId3 = addHabilidadPTU(rutacn, "Relacionar-Interpretar", xId3)
            dsId3 = addHabilidadPTU(rutacn, "Evaluar-Reflexionar", xId3)

        End If

        'MATEMÁTICAS
        Dim dtDistPos4 As New DataTable
        Dim xId4 As Integer
        dtDistPos4.Columns.Add()
        dtDistPos4.Rows.Add()

        ' Matemática follows the same pattern with one row holding 7. When its ensayo is created
        ' it gets four ejes and four habilidades but no areas.
        dtDistPos4.Rows(0).Item(0) = 7

        xId4 = addEnsayosSinConv(rutacn, "MATEMÁTICA", 1, 1, dtDistPos4, "PTU")
        If xId4 > 0 Then
            Dim dsId4 As Integer

            dsId4 = addEjePTU(rutacn, "Números", xId4)
            dsId4 = addEjePTU(rutacn, "Álgebra y Funciones", xId4)
            dsId4 = addEjePTU(rutacn, "Geometría", xId4)
            dsId4 = addEjePTU(rutacn, "Probabilidad y Estadística", xId4)

            dsId4 = addHabilidadPTU(rutacn, "Resolver problemas", xId4)
            dsId4 = addHabilidadPTU(rutacn, "Modelar", xId4)
            dsId4 = addHabilidadPTU(rutacn, "Representar", xId4)
            dsId4 = addHabilidadPTU(rutacn, "Argumentar", xId4)
        End If

        'HISTORIA Y G. S.
        Dim dtDistPos5 As New DataTable
        Dim xId5 As Integer
        dtDistPos5.Columns.Add()
        dtDistPos5.Rows.Add()

        ' Historia passes a single row holding 5. Its three ejes and three habilidades are added
        ' only when xId5 is positive.
        dtDistPos5.Rows(0).Item(0) = 5

        xId5 = addEnsayosSinConv(rutacn, "HISTORIA Y CIENCIAS SOCIALES", 1, 1, dtDistPos5, "PTU")
        If xId5 > 0 Then
            Dim dsId5 As Integer

            dsId5 = addEjePTU(rutacn, "Historia en perspectiva: Mundo, América y Chile", xId5)
            dsId5 = addEjePTU(rutacn, "Formación ciudadana", xId5)
            dsId5 = addEjePTU(rutacn, "Economía y sociedad", xId5)

            dsId5 = addHabilidadPTU(rutacn, "Pensamiento temporal y espacial", xId5)
            dsId5 = addHabilidadPTU(rutacn, "Análisis de fuentes de información", xId5)
            dsId5 = addHabilidadPTU(rutacn, "Pensamiento crítico", xId5)
        End If

        'CIENCIAS
        Dim dtDistPos6 As New DataTable
        Dim xId6 As Integer
        dtDistPos6.Columns.Add()
        dtDistPos6.Rows.Add()

        ' Ciencias is the only ensayo given more than one row: rows 0, 1 and 2 hold 12, 13 and 14.
        ' Each Rows.Add must come before the assignment to that row's index, otherwise Rows(n) is
        ' out of range.
        dtDistPos6.Rows(0).Item(0) = 12

        dtDistPos6.Rows.Add()

        dtDistPos6.Rows(1).Item(0) = 13

        dtDistPos6.Rows.Add()

        dtDistPos6.Rows(2).Item(0) = 14

        xId6 = addEnsayosSinConv(rutacn, "CIENCIAS", 1, 1, dtDistPos6, "PTU")
        If xId6 > 0 Then
            Dim dsId6 As Integer

            Dim idArea As Integer

            ' Here the eje result is used: dsId6 becomes the parent Id for the areas that follow.
            ' Each group of addAreaPTU calls must therefore stay directly after its addEjePTU
            ' call. For example, the Física call replaces dsId6, so Ondas through Electricidad y
            ' magnetismo attach to Física and not to Biología.
            dsId6 = addEjePTU(rutacn, "Biología", xId6)

            idArea = addAreaPTU(rutacn, "Organización, estructura y actividad celular", dsId6)
            idArea = addAreaPTU(rutacn, "Procesos y funciones biológicas", dsId6)
            idArea = addAreaPTU(rutacn, "Herencia y evolución", dsId6)
            idArea = addAreaPTU(rutacn, "Organismo y ambiente", dsId6)

            dsId6 = addEjePTU(rutacn, "Física", xId6)

            idArea = addAreaPTU(rutacn, "Ondas", dsId6)
            idArea = addAreaPTU(rutacn, "Mecánica", dsId6)
            idArea = addAreaPTU(rutacn, "Energía", dsId6)
            idArea = addAreaPTU(rutacn, "Electricidad y magnetismo", dsId6)

            ' Estructura atómica, Química orgánica and the estequiometría area receive the Id
            ' returned by this call.
            dsId6 = addEjePTU(rutacn, "Química", xId6)

            idArea = addAreaPTU(rutacn, "Estructura atómica", dsId6)
            idArea = addAreaPTU(rutacn, "Química orgánica", dsId6)
            idArea = addAreaPTU(rutacn, "Reacciones químicas y estequiometría", dsId6)

            ' From here dsId6 only receives the habilidad results. These are parented by xId6, the
            ' ensayo, so the last eje Id held in dsId6 is no longer needed by any later call.
            dsId6 = addHabilidadPTU(rutacn, "Observar y plantear preguntas", xId6)
            dsId6 = addHabilidadPTU(rutacn, "Planificar y conducir una investigación", xId6)
            dsId6 = addHabilidadPTU(rutacn, "Procesar y analizar la evidencia", xId6)
            dsId6 = addHabilidadPTU(rutacn, "Evaluar", xId6)
            dsId6 = addHabilidadPTU(rutacn, "Comunicar", xId6)
        End If
    End Sub

End Class
