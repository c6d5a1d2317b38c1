-- Talnevio school database (one per client).
-- Imported by ConexionDB.crearDB (ConexionDB.BaseDeDatosYTipos.vb:323) into a freshly created database.
-- No CREATE DATABASE / USE, every statement ends with , for MySqlBackups splitter.
-- Tables are spelled as the code spells them, the server runs lower_case_table_names=1.
SET NAMES utf8mb4;


-- ConexionDB.Ejes.vb:157, CargaBase.ImportarAlumnosSIGE.vb:826
CREATE TABLE IF NOT EXISTS `Grados` (
  `IdGrado` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ejes.vb:127, ConexionDB.ManagerYRespuestas.vb:160 (ALTER adds Activo)
CREATE TABLE IF NOT EXISTS `Asignaturas` (
  `IdAsignatura` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `Tipo` INT NULL DEFAULT 1,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AlumnosCursosYProfesores.vb:158, ConexionDB.UpdateDB2.vb:160 (INSERT IdTipo 3)
CREATE TABLE IF NOT EXISTS `TipoAsignatura` (
  `IdTipo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnosSIGE.vb:790, ConexionDB.Ejes.vb:157
CREATE TABLE IF NOT EXISTS `RelAsigGrad` (
  `IdRel` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `IdAsignatura` BIGINT NOT NULL,
  `IdGrado` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarCursos.vb:26 (SELECT * + positional Rows.Add of 4 values at line 129: IdCurso, Nombre, IdGrado, Activo)
CREATE TABLE IF NOT EXISTS `Cursos` (
  `IdCurso` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdGrado` BIGINT NOT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnos.vb:40 (SELECT * + positional Rows.Add of 5 values at line 346: IdAlumno, Rut, Nombre, Mail, Activo), ConexionDB.UpdateDB2.vb:186 adds ApellidoP/ApellidoM/Nombres AFTER Activo
CREATE TABLE IF NOT EXISTS `Alumnos` (
  `IdAlumno` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Rut` VARCHAR(12) NOT NULL,
  `Nombre` VARCHAR(200) NOT NULL DEFAULT '',
  `Mail` CHAR(200) NOT NULL DEFAULT '',
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `ApellidoP` TEXT NULL,
  `ApellidoM` TEXT NULL,
  `Nombres` TEXT NULL,
  UNIQUE KEY `UQ_Alumnos_Rut` (`Rut`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnos.vb:48 (SELECT * + positional Rows.Add at line 369: IdAlumno, IdCurso, IdRel, IdNivel)
CREATE TABLE IF NOT EXISTS `RelAlumCur` (
  `IdAlumno` BIGINT NOT NULL,
  `IdCurso` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL,
  `IdNivel` INT NOT NULL DEFAULT 1,
  KEY `IX_RelAlumCur_Alumno` (`IdAlumno`),
  KEY `IX_RelAlumCur_Curso` (`IdCurso`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnos.vb:59 (SELECT * + positional Rows.Add at line 372 puts IdRel 4th: IdAlumno, Niv, Fecha, IdRel, Prom), insert CargaBase.ImportarAlumnos.vb:61 uses CURDATE()
CREATE TABLE IF NOT EXISTS `NivelAlumno` (
  `IdAlumno` BIGINT NOT NULL,
  `Niv` INT NOT NULL DEFAULT 1,
  `Fecha` DATE NULL,
  `IdRel` BIGINT NOT NULL,
  `Prom` DECIMAL(10,2) NOT NULL DEFAULT 0,
  KEY `IX_NivelAlumno_Alumno` (`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarMailsYProfesoresLocal.vb:100 (SELECT * + positional Rows.Add of 5 values at line 180: IdProfesor, Nombre, Rut, Pass, Admin), ConexionProf.vb:753
CREATE TABLE IF NOT EXISTS `Profesores` (
  `IdProfesor` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL DEFAULT '',
  `Rut` VARCHAR(12) NOT NULL,
  `Pass` VARCHAR(100) NULL DEFAULT '',
  `Admin` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.ConfigYEncuestaBase.vb:125-277 (UPDATE without WHERE), ConexionDB.CantidadPreguntas.vb:507
CREATE TABLE IF NOT EXISTS `Config` (
  `ClasActivo` TINYINT(1) NOT NULL DEFAULT 0,
  `C1Clas` DECIMAL(10,2) NULL DEFAULT 0,
  `C2Clas` DECIMAL(10,2) NULL DEFAULT 0,
  `NivC1` VARCHAR(100) NULL DEFAULT '',
  `NivC2` VARCHAR(100) NULL DEFAULT '',
  `NivC3` VARCHAR(100) NULL DEFAULT '',
  `NivC4` VARCHAR(100) NULL DEFAULT '',
  `C1NivC` INT NULL DEFAULT 0,
  `C2NivC` INT NULL DEFAULT 0,
  `C3NivC` INT NULL DEFAULT 0,
  `NivC` INT NULL DEFAULT 3,
  `NivS1` VARCHAR(100) NULL DEFAULT '',
  `NivS2` VARCHAR(100) NULL DEFAULT '',
  `NivS3` VARCHAR(100) NULL DEFAULT '',
  `Logo` LONGBLOB NULL,
  `Ext` VARCHAR(20) NULL,
  `Corte1` INT NULL DEFAULT 0,
  `Corte2` INT NULL DEFAULT 0,
  `Corte3` INT NULL DEFAULT 0,
  `Texto1` TEXT NULL,
  `Texto2` TEXT NULL,
  `Texto3` TEXT NULL,
  `Texto4` TEXT NULL,
  `Texto5` TEXT NULL,
  `Texto6` TEXT NULL,
  `Texto7` TEXT NULL,
  `Texto8` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- the single Config row that the UPDATEs without WHERE write (ConexionDB.ConfigYEncuestaBase.vb:125, ConexionDB.CantidadPreguntas.vb:507)
INSERT INTO `Config` (`ClasActivo`) SELECT 0 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM `Config`);


-- ConexionDB.Ejes.vb:247, ConexionDB.EncuestasYPME.vb:241, ConexionDB.EnsayosPTUYLogin.vb:434
CREATE TABLE IF NOT EXISTS `Ejes` (
  `IdEje` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `PME` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `Visible` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:403
CREATE TABLE IF NOT EXISTS `EjesEnRel` (
  `IdEje` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL,
  KEY `IX_EjesEnRel` (`IdRel`,`IdEje`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ejes.vb:450, CargaBase.InsertaCurriculo.vb:235, ConexionDB.CargaAreasYEjes.vb:300
CREATE TABLE IF NOT EXISTS `Areas` (
  `IdArea` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `IdRel` BIGINT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `PME` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:439
CREATE TABLE IF NOT EXISTS `RelEjesAreas` (
  `IdEje` BIGINT NOT NULL,
  `IdArea` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ejes.vb:100, ConexionProf.vb:1081
CREATE TABLE IF NOT EXISTS `Subejes` (
  `IdSubeje` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Clave` VARCHAR(50) NULL,
  `Nombre` VARCHAR(500) NOT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ejes.vb:100, ConexionProf.vb:1044
CREATE TABLE IF NOT EXISTS `RelEjesSubejes` (
  `IdEje` BIGINT NOT NULL,
  `IdSubeje` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:181, ConexionDB.EncuestasYPME.vb:314, ConexionDB.Habilidades.vb:182
CREATE TABLE IF NOT EXISTS `Habilidades` (
  `IdHabilidad` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `PME` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `Visible` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:197
CREATE TABLE IF NOT EXISTS `HabsEnRel` (
  `IdHabilidad` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL,
  KEY `IX_HabsEnRel` (`IdRel`,`IdHabilidad`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:14, ConexionDB.CargaIndicadoresYOAE.vb:52
CREATE TABLE IF NOT EXISTS `OAE` (
  `IdOAE` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Detalle` TEXT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `OAT` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.InsertaCurriculo.vb:18, ConexionDB.CargaIndicadoresYOAE.vb:303
CREATE TABLE IF NOT EXISTS `IndicadoresEvaluacion` (
  `IdIndicador` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Detalle` TEXT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:46
CREATE TABLE IF NOT EXISTS `RelOAEIndicador` (
  `IdOAE` BIGINT NOT NULL,
  `IdIndicador` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:60
CREATE TABLE IF NOT EXISTS `RelEjesOAE` (
  `IdEje` BIGINT NOT NULL,
  `IdOAE` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:72
CREATE TABLE IF NOT EXISTS `RelAreasOAE` (
  `IdArea` BIGINT NOT NULL,
  `IdOAE` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.InsertaCurriculo.vb:82, ConexionDB.NombresAsignaturasYOAH.vb:16
CREATE TABLE IF NOT EXISTS `OAH` (
  `IdOAH` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Detalle` TEXT NULL,
  `IdRel` BIGINT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:209
CREATE TABLE IF NOT EXISTS `RelHabsOAH` (
  `IdHabilidad` BIGINT NOT NULL,
  `IdOAH` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.IndicadoresOAH.vb:134, ConexionDB.OAHUnidadesYCorrecciones.vb:181
CREATE TABLE IF NOT EXISTS `IndicadorOAH` (
  `IdIndicador` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Detalle` TEXT NULL,
  `Mineduc` INT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.IndicadoresOAH.vb:169
CREATE TABLE IF NOT EXISTS `RelOAHIndicador` (
  `IdOAH` BIGINT NOT NULL,
  `IdIndicador` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.InsertaCurriculo.vb:456, CargaBase.RelacionesCurriculo.vb:319, ConexionDB.CargaAreasYEjes.vb:513
CREATE TABLE IF NOT EXISTS `Unidades` (
  `IdUnidad` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `IdRel` BIGINT NULL,
  `Numero` INT NULL DEFAULT 0,
  `Nombre` VARCHAR(500) NOT NULL,
  `Semestre` INT NULL DEFAULT 1,
  `Mineduc` INT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `Horas` INT NULL DEFAULT 0,
  `Descripcion` TEXT NULL,
  `Proposito` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:34
CREATE TABLE IF NOT EXISTS `RelUnidadOAE` (
  `IdUnidad` BIGINT NOT NULL,
  `IdOAE` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.IndicadoresOAH.vb:67
CREATE TABLE IF NOT EXISTS `RelUnidadOAH` (
  `IdUnidad` BIGINT NOT NULL,
  `IdOAH` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.RelacionesCurriculo.vb:374
CREATE TABLE IF NOT EXISTS `RelUnidadHabs` (
  `IdUnidad` BIGINT NOT NULL,
  `IdHabilidad` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CargaIndicadoresYOAE.vb:273
CREATE TABLE IF NOT EXISTS `RelEjesUnidades` (
  `IdEje` BIGINT NOT NULL,
  `IdUnidad` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.OpcionesEncuestaYPME.vb:80
CREATE TABLE IF NOT EXISTS `RelUnidadEje` (
  `IdUnidad` BIGINT NOT NULL,
  `IdEje` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.OpcionesEncuestaYPME.vb:552
CREATE TABLE IF NOT EXISTS `RelGuiaOAE` (
  `IdGuia` BIGINT NOT NULL,
  `IdOAE` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.vb:302
CREATE TABLE IF NOT EXISTS `OAA` (
  `IdOAA` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Detalle` TEXT NULL,
  `IdUnidad` BIGINT NULL,
  `IdRel` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.vb:411
CREATE TABLE IF NOT EXISTS `PLAN_Resumen` (
  `IdResumen` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `IdUnidad` BIGINT NULL,
  `IdRel` BIGINT NULL,
  `Proposito` TEXT NULL,
  `PalabraClave` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.vb:379 (PLAN_Conocimientos & tabla, tabla = "")
CREATE TABLE IF NOT EXISTS `PLAN_Conocimientos` (
  `IdResumen` BIGINT NOT NULL,
  `Conocimiento` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.vb:379 (tabla = "Previos")
CREATE TABLE IF NOT EXISTS `PLAN_ConocimientosPrevios` (
  `IdResumen` BIGINT NOT NULL,
  `Conocimiento` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CantidadPreguntas.vb:601
CREATE TABLE IF NOT EXISTS `PLAN_CantidadHorasSemanales` (
  `IdRel` BIGINT NOT NULL,
  `Horas` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ensayos.vb:107
CREATE TABLE IF NOT EXISTS `TipoTexto` (
  `IdTipoTexto` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ensayos.vb:130
CREATE TABLE IF NOT EXISTS `HabilidadCognitiva` (
  `IDHabilidadCognitiva` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `IdAsignatura` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesional.vb:321
CREATE TABLE IF NOT EXISTS `TP_SectorEconomico` (
  `IDTP_SE` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesional.vb:339
CREATE TABLE IF NOT EXISTS `TP_Especialidad` (
  `IDTP_Esp` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `IDTP_SE` BIGINT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesional.vb:356
CREATE TABLE IF NOT EXISTS `TP_Mención` (
  `IDTP_Men` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `IDTP_Esp` BIGINT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Cursos.vb:77, ConexionDB.TecnicoProfesional.vb
CREATE TABLE IF NOT EXISTS `TP_Modulo` (
  `IDTP_Mod` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `Horas` INT NULL DEFAULT 0,
  `IdGrado` BIGINT NULL,
  `IDTP_Esp` BIGINT NULL,
  `IDTP_Men` BIGINT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesionalEdicion.vb:668
CREATE TABLE IF NOT EXISTS `TP_OA` (
  `IDTP_OA` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Clave` VARCHAR(100) NULL,
  `Detalle` TEXT NULL,
  `IDTP_Mod` BIGINT NULL,
  `Tipo` INT NULL DEFAULT 1,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesionalEdicion.vb:438, ConexionDB.PSUYEjesPME.vb:37
CREATE TABLE IF NOT EXISTS `TP_AprendizajeEsperado` (
  `TP_IDAE` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Clave` VARCHAR(100) NULL,
  `Detalle` TEXT NULL,
  `IDTP_Mod` BIGINT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.TecnicoProfesionalEdicion.vb:492, ConexionDB.PSUYEjesPME.vb:93
CREATE TABLE IF NOT EXISTS `TP_CriteriosEvaluación` (
  `TP_IDCE` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Clave` VARCHAR(100) NULL,
  `Detalle` TEXT NULL,
  `TP_IDAE` BIGINT NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:99
CREATE TABLE IF NOT EXISTS `EjesUniversitario` (
  `IdEjes` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) NOT NULL DEFAULT '1',
  `IdRel` bigint(20) NOT NULL,
  PRIMARY KEY (`IdEjes`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:106
CREATE TABLE IF NOT EXISTS `AreasUniversitario` (
  `IdArea` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) NOT NULL DEFAULT '1',
  `IdEjes` bigint(20) NOT NULL,
  PRIMARY KEY (`IdArea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:113
CREATE TABLE IF NOT EXISTS `HabilidadesUniversitario` (
  `IdHabilidades` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) DEFAULT '1',
  `IdRel` bigint(20) NOT NULL,
  PRIMARY KEY (`IdHabilidades`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:119
CREATE TABLE IF NOT EXISTS `OAHUniversitario` (
  `IdOAH` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Detalle` varchar(1500) NOT NULL DEFAULT ' ',
  `Visible` tinyint(1) NOT NULL DEFAULT '1',
  `IdHabilidad` bigint(20) NOT NULL,
  PRIMARY KEY (`IdOAH`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:242 (+ ALTER at line 248 IdEnsayo AFTER Visible)
CREATE TABLE IF NOT EXISTS `EjesPTU` (
  `IdEjes` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) NOT NULL DEFAULT 1,
  `IdEnsayo` BIGINT(20) NOT NULL,
  PRIMARY KEY (`IdEjes`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:221
CREATE TABLE IF NOT EXISTS `AreasPTU` (
  `IdArea` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) NOT NULL DEFAULT 1,
  `IdEjes` BIGINT(20) NOT NULL,
  PRIMARY KEY (`IdArea`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:262 (+ ALTER at line 268 IdEnsayo AFTER Visible)
CREATE TABLE IF NOT EXISTS `HabilidadesPTU` (
  `IdHabilidades` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Visible` tinyint(1) DEFAULT 1,
  `IdEnsayo` BIGINT(20) NOT NULL,
  PRIMARY KEY (`IdHabilidades`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:255 (Detalle NOT NULL without default there, addOAHPTU inserts only Nombre, IdHabilidad, so a default is given here)
CREATE TABLE IF NOT EXISTS `OAHPTU` (
  `IdOAH` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `Detalle` varchar(1500) NOT NULL DEFAULT ' ',
  `Visible` tinyint(1) NOT NULL DEFAULT 1,
  `IdHabilidad` bigint(20) NOT NULL,
  PRIMARY KEY (`IdOAH`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:235
CREATE TABLE IF NOT EXISTS `DistEjesPTU` (
  `IdEnsayo` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) NOT NULL,
  `IdArea` bigint(20) NOT NULL,
  PRIMARY KEY (`IdEnsayo`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Ensayos.vb:153, ConexionDB.AlumnosYEjesTP.vb:109
CREATE TABLE IF NOT EXISTS `DistEjesPSU` (
  `IdEnsayo` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) NOT NULL DEFAULT 1,
  `IdArea` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdEnsayo`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.LoadPruebas.vb:53, ConexionProf.vb:374
CREATE TABLE IF NOT EXISTS `EnsayosSIMCE` (
  `IdEnsayo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `C1` INT NULL DEFAULT 0,
  `C2` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.LoadPruebas.vb:68, ConexionProf.vb:323
CREATE TABLE IF NOT EXISTS `EnsayosPSU` (
  `IdEnsayo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `NumPreg` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:249
CREATE TABLE IF NOT EXISTS `EnsayosPTU` (
  `IdEnsayo` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `NumPreg` int(11) NOT NULL,
  PRIMARY KEY (`IdEnsayo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:526 (SQL Server DDL), ConexionDB.LoadPruebas.vb:44
CREATE TABLE IF NOT EXISTS `EnsayosPME` (
  `IdEnsayo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(1000) NOT NULL,
  `corte1` INT NULL DEFAULT 0,
  `corte2` INT NULL DEFAULT 0,
  `corte3` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Corregidos.vb:15x, ConexionDB.Catalogos.vb:123 (DistEnsayos & tipo)
CREATE TABLE IF NOT EXISTS `DistEnsayosSIMCE` (
  `IdEnsayo` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Corregidos.vb:15x, ConexionDB.Catalogos.vb:123 (DistEnsayos & tipo)
CREATE TABLE IF NOT EXISTS `DistEnsayosPSU` (
  `IdEnsayo` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Corregidos.vb:15x, ConexionDB.Catalogos.vb:123 (DistEnsayos & tipo)
CREATE TABLE IF NOT EXISTS `DistEnsayosPME` (
  `IdEnsayo` BIGINT NOT NULL,
  `IdRel` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:321
CREATE TABLE IF NOT EXISTS `DistEnsayosPTU` (
  `IdEnsayo` bigint(20) NOT NULL,
  `IdRel` bigint(20) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarProfesoresWebYConv.vb:278, ConexionDB.Resultados.vb:20
CREATE TABLE IF NOT EXISTS `AnnoPSU` (
  `IdEnsayo` BIGINT NOT NULL,
  `Anno` INT NOT NULL,
  `PC` INT NOT NULL,
  `PS` INT NOT NULL,
  `P` INT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:214
CREATE TABLE IF NOT EXISTS `AnnoPTU` (
  `IdEnsayo` bigint(20) NOT NULL,
  `Anno` int(11) NOT NULL,
  `PC` int(11) NOT NULL,
  `PS` int(11) NOT NULL,
  `P` int(11) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:26, ConexionDB.Corregidos.vb:148
CREATE TABLE IF NOT EXISTS `PruebasCurr` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdRel` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasCurr_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:28
CREATE TABLE IF NOT EXISTS `PruebasDiag` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdRel` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasDiag_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:34
CREATE TABLE IF NOT EXISTS `PruebasLibre` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdRel` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasLibre_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:37 (IdEnsayo instead of IdRel)
CREATE TABLE IF NOT EXISTS `PruebasSIMCE` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdEnsayo` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasSIMCE_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:30, ConexionDB.UpdateDB.vb:470 (SQL Server DDL)
CREATE TABLE IF NOT EXISTS `PruebasPME` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdEnsayo` BIGINT NULL,
  `Medicion` INT NULL DEFAULT 0,
  `IdRel` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasPME_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:32, ConexionDB.UpdateDB.vb:112 (SQL Server DDL), no IdRel/IdProfesor in the inserts
CREATE TABLE IF NOT EXISTS `PruebasTest` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasTest_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:76, ConexionDB.TecnicoProfesional.vb:410
CREATE TABLE IF NOT EXISTS `PruebasTP` (
  `IdPrueba` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IDTP_Mod` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `PDF1` LONGBLOB NULL,
  `PDF2` LONGBLOB NULL,
  `PDF3` LONGBLOB NULL,
  `PDF4` LONGBLOB NULL,
  `NAlt` INT NULL DEFAULT 5,
  `BasePreg` TINYINT(1) NOT NULL DEFAULT 0,
  `AplicableWeb` TINYINT(1) NOT NULL DEFAULT 0,
  `Institucional` BIGINT NOT NULL DEFAULT -1,
  UNIQUE KEY `UQ_PruebasTP_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebasAlcalde.vb:39 (same shape as the PruebasPTU DDL, ConexionDB.ManagerYRespuestas.vb:145 ALTER adds Activo)
CREATE TABLE IF NOT EXISTS `PruebasPSU` (
  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `IdEnsayo` bigint(20) NOT NULL,
  `IdProfesor` bigint(20) NOT NULL,
  `Fecha` datetime NOT NULL,
  `Formas` int(11) NOT NULL,
  `NotaMin` int(11) NOT NULL,
  `P4` int(11) NOT NULL,
  `P7` int(11) NOT NULL,
  `Anno` int(11) NOT NULL,
  `PregME` int(11) DEFAULT 0,
  `Priv` tinyint(1) DEFAULT 0,
  `Activo` tinyint(1) DEFAULT 1,
  `PDF1` longblob DEFAULT NULL,
  `PDF2` longblob DEFAULT NULL,
  `PDF3` longblob DEFAULT NULL,
  `PDF4` longblob DEFAULT NULL,
  `NAlt` int(11) NOT NULL DEFAULT 5,
  `BasePreg` tinyint(1) NOT NULL DEFAULT 0,
  `AplicableWeb` tinyint(1) DEFAULT 0,
  `Institucional` bigint(20) NOT NULL DEFAULT -1,
  PRIMARY KEY (`IdPrueba`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:270
CREATE TABLE IF NOT EXISTS `PruebasPTU` (
  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `IdEnsayo` bigint(20) NOT NULL,
  `IdProfesor` bigint(20) NOT NULL,
  `Fecha` datetime NOT NULL,
  `Formas` int(11) NOT NULL,
  `NotaMin` int(11) NOT NULL,
  `P4` int(11) NOT NULL,
  `P7` int(11) NOT NULL,
  `Anno` int(11) NOT NULL,
  `PregME` int(11) DEFAULT 0,
  `Priv` tinyint(1) DEFAULT 0,
  `Activo` tinyint(1) DEFAULT 1,
  `PDF1` longblob DEFAULT NULL,
  `PDF2` longblob DEFAULT NULL,
  `PDF3` longblob DEFAULT NULL,
  `PDF4` longblob DEFAULT NULL,
  `NAlt` int(11) NOT NULL DEFAULT 5,
  `BasePreg` tinyint(1) NOT NULL DEFAULT 0,
  `AplicableWeb` tinyint(1) DEFAULT 0,
  `Institucional` bigint(20) NOT NULL DEFAULT -1,
  PRIMARY KEY (`IdPrueba`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:127
CREATE TABLE IF NOT EXISTS `PruebasUniversitario` (
  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `IdRel` bigint(20) NOT NULL,
  `IdProfesor` bigint(20) NOT NULL,
  `Fecha` datetime NOT NULL,
  `PregC` int(11) NOT NULL,
  `PregA` int(11) NOT NULL,
  `Formas` int(11) NOT NULL,
  `NotaMin` int(11) NOT NULL,
  `P4` int(11) NOT NULL,
  `P7` int(11) NOT NULL,
  `Des` int(11) NOT NULL,
  `Priv` tinyint(1) DEFAULT '0',
  `Activo` tinyint(1) DEFAULT '1',
  `PDF1` longblob,
  `PDF2` longblob,
  `PDF3` longblob,
  `PDF4` longblob,
  `NAlt` int(11) DEFAULT NULL,
  `BasePreg` tinyint(1) NOT NULL DEFAULT '0',
  `AplicableWeb` tinyint(1) NOT NULL DEFAULT '0',
  `Institucional` bigint(20) NOT NULL DEFAULT '-1',
  PRIMARY KEY (`IdPrueba`),
  UNIQUE KEY `UQ__PruebasDiag__00000000000000AB` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:27
CREATE TABLE IF NOT EXISTS `PruebasBase` (
  `IdPrueba` bigint(20) NOT NULL AUTO_INCREMENT,
  `Nombre` varchar(200) NOT NULL,
  `IdRel` bigint(20) NOT NULL,
  `IdProfesor` bigint(20) NOT NULL,
  `Fecha` datetime NOT NULL,
  `PregC` int(11) NOT NULL,
  `Priv` tinyint(1) DEFAULT '0',
  `Activo` tinyint(1) DEFAULT '1',
  `NAlt` int(11) DEFAULT NULL,
  `Institucional` bigint(20) NOT NULL DEFAULT '-1',
  PRIMARY KEY (`IdPrueba`),
  UNIQUE KEY `UQ__PruebasDiag__00000000000000AB` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasCurr` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasDiag` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasLibre` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  `F` int(11) DEFAULT 0,
  `G` int(11) DEFAULT 0,
  `H` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasSIMCE` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasPSU` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:294
CREATE TABLE IF NOT EXISTS `RespuestasPTU` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:484 (SQL Server DDL), ConexionDB.RepAlumInit.vb:49
CREATE TABLE IF NOT EXISTS `RespuestasPME` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:140 (SQL Server DDL), ConexionDB.EncuestasYPME.vb:417
CREATE TABLE IF NOT EXISTS `RespuestasTest` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.RepAlumInit.vb:49, ConexionDB.Ensayos.vb (INSERT INTO Respuestas & tipo)
CREATE TABLE IF NOT EXISTS `RespuestasTP` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:153
CREATE TABLE IF NOT EXISTS `RespuestasUniversitario` (
  `IdPrueba` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `A` int(11) DEFAULT 0,
  `B` int(11) DEFAULT 0,
  `C` int(11) DEFAULT 0,
  `D` int(11) DEFAULT 0,
  `E` int(11) DEFAULT 0,
  KEY `IX_Resp` (`IdPrueba`,`Forma`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:308, ConexionDB.OAHUnidadesYCorrecciones.vb:206, ConexionDB.Ensayos.vb:107 (IdTipoTexto, IDHabilidadCognitiva)
CREATE TABLE IF NOT EXISTS `EjesHabsCurr` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  `IdTipoTexto` bigint(20) DEFAULT 1,
  `IDHabilidadCognitiva` bigint(20) DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:308, ConexionDB.AlumnosYEjesTP.vb:57,137, ConexionDB.OAHUnidadesYCorrecciones.vb:206
CREATE TABLE IF NOT EXISTS `EjesHabsDiag` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:308, ConexionDB.AlumnosYEjesTP.vb:57,137, ConexionDB.OAHUnidadesYCorrecciones.vb:206
CREATE TABLE IF NOT EXISTS `EjesHabsLibre` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:308, ConexionDB.AlumnosYEjesTP.vb:57,137, ConexionDB.OAHUnidadesYCorrecciones.vb:206
CREATE TABLE IF NOT EXISTS `EjesHabsSIMCE` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:308, ConexionDB.AlumnosYEjesTP.vb:57,137, ConexionDB.OAHUnidadesYCorrecciones.vb:206
CREATE TABLE IF NOT EXISTS `EjesHabsPSU` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:614 (SQL Server DDL), ConexionDB.Ensayos.vb:25 reads IdArea
CREATE TABLE IF NOT EXISTS `EjesHabsPME` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:155 (SQL Server DDL: IdEje, IdSubeje, IdHabilidad), ConexionDB.EncuestasYPME.vb:434, ConexionDB.Ensayos.vb:25 reads IdArea
CREATE TABLE IF NOT EXISTS `EjesHabsTest` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AlumnosYEjesTP.vb:82,135 (IDTP_OA, IDTP_AE, IDTP_CE)
CREATE TABLE IF NOT EXISTS `EjesHabsTP` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdSubeje` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  `IdOAE` bigint(20) NOT NULL DEFAULT 1,
  `IdIndicador` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_OA` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_AE` bigint(20) NOT NULL DEFAULT 1,
  `IDTP_CE` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:325
CREATE TABLE IF NOT EXISTS `EjesHabsPTU` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:89
CREATE TABLE IF NOT EXISTS `EjesHabsUniversitario` (
  `IdPrueba` bigint(20) NOT NULL,
  `Pregunta` int(11) NOT NULL,
  `IdEje` bigint(20) DEFAULT 1,
  `IdArea` bigint(20) DEFAULT 1,
  `IdHabilidad` bigint(20) DEFAULT 1,
  `IdOAH` bigint(20) NOT NULL DEFAULT 1,
  `IndicadorOAH` bigint(20) NOT NULL DEFAULT 1,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosCurr` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosDiag` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosLibre` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosSIMCE` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosPSU` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:304
CREATE TABLE IF NOT EXISTS `ResultadosPTU` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL,
  `PS` int(11) NOT NULL,
  `P` int(11) NOT NULL,
  `Fecha` datetime NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:498 (SQL Server DDL with PB), ConexionDB.AddCorr.vb:163
CREATE TABLE IF NOT EXISTS `ResultadosPME` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `PB` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:126 (SQL Server DDL with PB), ConexionDB.AddCorr.vb:163
CREATE TABLE IF NOT EXISTS `ResultadosTest` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `PB` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosTP` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddCorr.vb:163,195,237 (INSERT INTO Resultados & prueba.Tipo, same shape as the ResultadosPTU DDL, PC/PS/P defaulted because only the PSU/PTU branch writes them)
CREATE TABLE IF NOT EXISTS `ResultadosUniversitario` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Forma` int(11) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `M` decimal(65,2) NOT NULL,
  `O` decimal(65,2) NOT NULL,
  `PPon` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PCer` decimal(65,2) NOT NULL DEFAULT 0.00,
  `PAb` decimal(65,2) NOT NULL DEFAULT 0.00,
  `Nota` float(3,2) NOT NULL,
  `PC` int(11) NOT NULL DEFAULT 0,
  `PS` int(11) NOT NULL DEFAULT 0,
  `P` int(11) NOT NULL DEFAULT 0,
  `Fecha` datetime NOT NULL,
  KEY `IX_Res` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:64
CREATE TABLE IF NOT EXISTS `ResultadosBase` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Respuesta` varchar(600) NOT NULL,
  `Fecha` datetime NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoCurr` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoDiag` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoLibre` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoSIMCE` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoPSU` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB2.vb:227
CREATE TABLE IF NOT EXISTS `DetalleAlumnoPTU` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoPME` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoTest` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoTP` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDetalle.vb:152, ConexionDB.AddCorr.vb:288 (same shape as the DetalleAlumnoPTU DDL)
CREATE TABLE IF NOT EXISTS `DetalleAlumnoUniversitario` (
  `IdPrueba` bigint(20) NOT NULL,
  `IdAlumno` bigint(20) NOT NULL,
  `Tipo` int(11) NOT NULL,
  `Id` bigint(20) NOT NULL,
  `B` decimal(65,2) NOT NULL,
  `T` decimal(65,2) NOT NULL,
  KEY `IX_Det` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:389 (Curr/Libre/SIMCE/Diag only), ConexionDB.vb:256 SELECT * expects IdPrueba, Pregunta, Enunciado, PMax, Salto, Anulada; Salto is a Decimal step (ConexionDB.vb:196)
CREATE TABLE IF NOT EXISTS `PregAbtasCurr` (
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Enunciado` LONGBLOB NULL,
  `PMax` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Salto` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Anulada` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:91
CREATE TABLE IF NOT EXISTS `CorrAbtasCurr` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Puntaje` DECIMAL(10,2) NOT NULL DEFAULT 0,
  KEY `IX_Corr` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:60, ConexionDB2.vb:30 (Hoja read as Byte())
CREATE TABLE IF NOT EXISTS `HojasAbtasCurr` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Hoja` LONGBLOB NULL,
  `Ext` VARCHAR(20) NULL,
  KEY `IX_Hojas` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:53, ConexionDB.OAHUnidadesYCorrecciones.vb:374
CREATE TABLE IF NOT EXISTS `ComentariosCurr` (
  `IdPrueba` BIGINT NOT NULL,
  `IdAlumno` BIGINT NOT NULL,
  `Nro` INT NULL DEFAULT 0,
  `Comentario` TEXT NULL,
  `XIni` INT NULL DEFAULT 0,
  `YIni` INT NULL DEFAULT 0,
  `XFin` INT NULL DEFAULT 0,
  `YFin` INT NULL DEFAULT 0,
  `Hoja` INT NULL DEFAULT 0,
  KEY `IX_Com` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:389 (Curr/Libre/SIMCE/Diag only), ConexionDB.vb:256 SELECT * expects IdPrueba, Pregunta, Enunciado, PMax, Salto, Anulada; Salto is a Decimal step (ConexionDB.vb:196)
CREATE TABLE IF NOT EXISTS `PregAbtasDiag` (
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Enunciado` LONGBLOB NULL,
  `PMax` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Salto` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Anulada` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:91
CREATE TABLE IF NOT EXISTS `CorrAbtasDiag` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Puntaje` DECIMAL(10,2) NOT NULL DEFAULT 0,
  KEY `IX_Corr` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:60, ConexionDB2.vb:30 (Hoja read as Byte())
CREATE TABLE IF NOT EXISTS `HojasAbtasDiag` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Hoja` LONGBLOB NULL,
  `Ext` VARCHAR(20) NULL,
  KEY `IX_Hojas` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:53, ConexionDB.OAHUnidadesYCorrecciones.vb:374
CREATE TABLE IF NOT EXISTS `ComentariosDiag` (
  `IdPrueba` BIGINT NOT NULL,
  `IdAlumno` BIGINT NOT NULL,
  `Nro` INT NULL DEFAULT 0,
  `Comentario` TEXT NULL,
  `XIni` INT NULL DEFAULT 0,
  `YIni` INT NULL DEFAULT 0,
  `XFin` INT NULL DEFAULT 0,
  `YFin` INT NULL DEFAULT 0,
  `Hoja` INT NULL DEFAULT 0,
  KEY `IX_Com` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:389 (Curr/Libre/SIMCE/Diag only), ConexionDB.vb:256 SELECT * expects IdPrueba, Pregunta, Enunciado, PMax, Salto, Anulada; Salto is a Decimal step (ConexionDB.vb:196)
CREATE TABLE IF NOT EXISTS `PregAbtasLibre` (
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Enunciado` LONGBLOB NULL,
  `PMax` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Salto` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Anulada` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:91
CREATE TABLE IF NOT EXISTS `CorrAbtasLibre` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Puntaje` DECIMAL(10,2) NOT NULL DEFAULT 0,
  KEY `IX_Corr` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:60, ConexionDB2.vb:30 (Hoja read as Byte())
CREATE TABLE IF NOT EXISTS `HojasAbtasLibre` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Hoja` LONGBLOB NULL,
  `Ext` VARCHAR(20) NULL,
  KEY `IX_Hojas` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:53, ConexionDB.OAHUnidadesYCorrecciones.vb:374
CREATE TABLE IF NOT EXISTS `ComentariosLibre` (
  `IdPrueba` BIGINT NOT NULL,
  `IdAlumno` BIGINT NOT NULL,
  `Nro` INT NULL DEFAULT 0,
  `Comentario` TEXT NULL,
  `XIni` INT NULL DEFAULT 0,
  `YIni` INT NULL DEFAULT 0,
  `XFin` INT NULL DEFAULT 0,
  `YFin` INT NULL DEFAULT 0,
  `Hoja` INT NULL DEFAULT 0,
  KEY `IX_Com` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:389 (Curr/Libre/SIMCE/Diag only), ConexionDB.vb:256 SELECT * expects IdPrueba, Pregunta, Enunciado, PMax, Salto, Anulada; Salto is a Decimal step (ConexionDB.vb:196)
CREATE TABLE IF NOT EXISTS `PregAbtasSIMCE` (
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Enunciado` LONGBLOB NULL,
  `PMax` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Salto` DECIMAL(10,2) NOT NULL DEFAULT 0,
  `Anulada` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdPrueba`,`Pregunta`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:91
CREATE TABLE IF NOT EXISTS `CorrAbtasSIMCE` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Puntaje` DECIMAL(10,2) NOT NULL DEFAULT 0,
  KEY `IX_Corr` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasAbiertas.vb:60, ConexionDB2.vb:30 (Hoja read as Byte())
CREATE TABLE IF NOT EXISTS `HojasAbtasSIMCE` (
  `IdAlumno` BIGINT NOT NULL,
  `IdPrueba` BIGINT NOT NULL,
  `Hoja` LONGBLOB NULL,
  `Ext` VARCHAR(20) NULL,
  KEY `IX_Hojas` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:53, ConexionDB.OAHUnidadesYCorrecciones.vb:374
CREATE TABLE IF NOT EXISTS `ComentariosSIMCE` (
  `IdPrueba` BIGINT NOT NULL,
  `IdAlumno` BIGINT NOT NULL,
  `Nro` INT NULL DEFAULT 0,
  `Comentario` TEXT NULL,
  `XIni` INT NULL DEFAULT 0,
  `YIni` INT NULL DEFAULT 0,
  `XFin` INT NULL DEFAULT 0,
  `YFin` INT NULL DEFAULT 0,
  `Hoja` INT NULL DEFAULT 0,
  KEY `IX_Com` (`IdPrueba`,`IdAlumno`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddPruebas.vb:181
CREATE TABLE IF NOT EXISTS `UnidadesPruebasCurr` (
  `IdPrueba` BIGINT NOT NULL,
  `IdUnidad` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:282, ConexionDB.ConfigYEncuestaBase.vb:358
CREATE TABLE IF NOT EXISTS `RelTest` (
  `IdPrueba` BIGINT NULL,
  `IdTipoTest` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.UpdateDB.vb:183, ConexionDB.ConfigYEncuestaBase.vb:398
CREATE TABLE IF NOT EXISTS `TipoTest` (
  `IdTipoTest` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NULL,
  UNIQUE KEY `UQ_TipoTest_Nombre` (`Nombre`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Catalogos.vb:76, ConexionDB.OAHUnidadesYCorrecciones.vb:425
CREATE TABLE IF NOT EXISTS `PruebaOnline` (
  `IdPruebaOnline` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `IdPrueba` BIGINT NOT NULL,
  `TipoPrueba` VARCHAR(50) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Catalogos.vb:76 (keyed per course: DataTable.Load takes the reader's key as the table's)
CREATE TABLE IF NOT EXISTS `CursoPruebaOnline` (
  `IdPruebaOnline` BIGINT NOT NULL,
  `IdCurso` BIGINT NOT NULL,
  `FechaLiberacion` DATETIME NULL,
  `FechaResultados` DATETIME NULL,
  `Forma` INT NULL DEFAULT 1,
  `TiempoDuracion` INT NULL DEFAULT 0,
  `FechaCorreccion` DATETIME NULL,
  `MuestraResultados` TINYINT(1) NOT NULL DEFAULT 0,
  `Liberada` TINYINT(1) NOT NULL DEFAULT 0,
  `Modificada` TINYINT(1) NOT NULL DEFAULT 0,
  `MuestraContenido` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdPruebaOnline`, `IdCurso`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.OAHUnidadesYCorrecciones.vb:394
CREATE TABLE IF NOT EXISTS `AlumnoPruebaOnline` (
  `IdPruebaOnline` BIGINT NOT NULL,
  `IdAlumno` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AsignaturasYConteos.vb:32, ConexionProf.vb:695,1170; DificultadM gets 2 decimals (ConexionDB.CursosYPreguntasBase.vb:266)
CREATE TABLE IF NOT EXISTS `PreguntasBase` (
  `IdPregunta` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NULL,
  `IdEje` BIGINT NULL DEFAULT 1,
  `IdSubeje` BIGINT NULL DEFAULT 1,
  `IdHabilidad` BIGINT NULL DEFAULT 1,
  `Dificultad` INT NULL DEFAULT 0,
  `Corr` VARCHAR(5) NULL,
  `NAlt` INT NULL DEFAULT 5,
  `EnColegio` TINYINT(1) NOT NULL DEFAULT 0,
  `IdRel` BIGINT NULL,
  `DificultadM` DECIMAL(10,2) NULL DEFAULT 0,
  `IdProfesor` BIGINT NULL,
  `Diag` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AsignaturasYConteos.vb:32
CREATE TABLE IF NOT EXISTS `PreguntaBaseEnTipo` (
  `IdPregunta` BIGINT NOT NULL,
  `Curr` TINYINT(1) NOT NULL DEFAULT 0,
  `Diag` TINYINT(1) NOT NULL DEFAULT 0,
  `PME` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasPorTipo.vb / ConexionDB.AsignaturasYConteos.vb:32
CREATE TABLE IF NOT EXISTS `RelPreguntaCurr` (
  `IdPregunta` BIGINT NOT NULL,
  `IdUnidad` BIGINT NULL DEFAULT 1,
  `IdOAE` BIGINT NULL DEFAULT 1,
  `IdIndicador` BIGINT NULL DEFAULT 1,
  `IdHabilidad` BIGINT NULL DEFAULT 1,
  `IdOAH` BIGINT NULL DEFAULT 1,
  `IndicadorOAH` BIGINT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AsignaturasYConteos.vb:49
CREATE TABLE IF NOT EXISTS `RelPreguntaDiag` (
  `IdPregunta` BIGINT NOT NULL,
  `IdEje` BIGINT NULL DEFAULT 1,
  `IdArea` BIGINT NULL DEFAULT 1,
  `IdHabilidad` BIGINT NULL DEFAULT 1,
  `IdOAH` BIGINT NULL DEFAULT 1,
  `IndicadorOAH` BIGINT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.PreguntasPorTipo.vb:232
CREATE TABLE IF NOT EXISTS `RelPreguntaPME` (
  `IdPregunta` BIGINT NOT NULL,
  `IdEje` BIGINT NULL DEFAULT 1,
  `IdArea` BIGINT NULL DEFAULT 1,
  `IdHabilidad` BIGINT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:87, ConexionProf.vb:1338
CREATE TABLE IF NOT EXISTS `Grupos` (
  `IdGrupo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `EnColegio` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:43, ConexionProf.vb:656
CREATE TABLE IF NOT EXISTS `PreguntaEnGrupo` (
  `IdGrupo` BIGINT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:27-62, ConexionProf.vb (PruebasCurrBase)
CREATE TABLE IF NOT EXISTS `PruebasCurrBase` (
  `IdPruebaBase` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdRel` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Des` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `EnColegio` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:27-62, ConexionProf.vb (PruebasSIMCEBase)
CREATE TABLE IF NOT EXISTS `PruebasSIMCEBase` (
  `IdPruebaBase` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdEnsayo` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `PregC` INT NULL DEFAULT 0,
  `PregA` INT NULL DEFAULT 0,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `EnColegio` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:27-62, ConexionProf.vb (PruebasPSUBase)
CREATE TABLE IF NOT EXISTS `PruebasPSUBase` (
  `IdPruebaBase` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `IdEnsayo` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Fecha` DATETIME NULL,
  `Formas` INT NULL DEFAULT 1,
  `NotaMin` INT NULL DEFAULT 0,
  `P4` INT NULL DEFAULT 0,
  `P7` INT NULL DEFAULT 0,
  `Anno` INT NULL DEFAULT 0,
  `PregME` INT NULL DEFAULT 0,
  `Priv` TINYINT(1) NOT NULL DEFAULT 0,
  `EnColegio` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionProf.vb:1675
CREATE TABLE IF NOT EXISTS `DistribucionPruebaCurr` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:67, ConexionProf.vb:1630
CREATE TABLE IF NOT EXISTS `FormasPruebaCurr` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Forma` INT NOT NULL,
  `Pregunta` INT NOT NULL,
  `A` INT NULL DEFAULT 0,
  `B` INT NULL DEFAULT 0,
  `C` INT NULL DEFAULT 0,
  `D` INT NULL DEFAULT 0,
  `E` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionDB.Alcalde.vb:218
CREATE TABLE IF NOT EXISTS `PruebaCurrDesdeBase` (
  `IdPrueba` BIGINT NOT NULL,
  `IdPruebaBase` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionProf.vb:1675
CREATE TABLE IF NOT EXISTS `DistribucionPruebaDiag` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:67, ConexionProf.vb:1630
CREATE TABLE IF NOT EXISTS `FormasPruebaDiag` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Forma` INT NOT NULL,
  `Pregunta` INT NOT NULL,
  `A` INT NULL DEFAULT 0,
  `B` INT NULL DEFAULT 0,
  `C` INT NULL DEFAULT 0,
  `D` INT NULL DEFAULT 0,
  `E` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionDB.Alcalde.vb:218
CREATE TABLE IF NOT EXISTS `PruebaDiagDesdeBase` (
  `IdPrueba` BIGINT NOT NULL,
  `IdPruebaBase` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionProf.vb:1675
CREATE TABLE IF NOT EXISTS `DistribucionPruebaSIMCE` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:67, ConexionProf.vb:1630
CREATE TABLE IF NOT EXISTS `FormasPruebaSIMCE` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Forma` INT NOT NULL,
  `Pregunta` INT NOT NULL,
  `A` INT NULL DEFAULT 0,
  `B` INT NULL DEFAULT 0,
  `C` INT NULL DEFAULT 0,
  `D` INT NULL DEFAULT 0,
  `E` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionDB.Alcalde.vb:218
CREATE TABLE IF NOT EXISTS `PruebaSIMCEDesdeBase` (
  `IdPrueba` BIGINT NOT NULL,
  `IdPruebaBase` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionProf.vb:1675
CREATE TABLE IF NOT EXISTS `DistribucionPruebaPSU` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:67, ConexionProf.vb:1630
CREATE TABLE IF NOT EXISTS `FormasPruebaPSU` (
  `IdPruebaBase` BIGINT NOT NULL,
  `Forma` INT NOT NULL,
  `Pregunta` INT NOT NULL,
  `A` INT NULL DEFAULT 0,
  `B` INT NULL DEFAULT 0,
  `C` INT NULL DEFAULT 0,
  `D` INT NULL DEFAULT 0,
  `E` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.CursosYPreguntasBase.vb:22,170, ConexionDB.Alcalde.vb:218
CREATE TABLE IF NOT EXISTS `PruebaPSUDesdeBase` (
  `IdPrueba` BIGINT NOT NULL,
  `IdPruebaBase` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:1154 (SELECT Serie FROM Serie, kept here too since the prof DB is a copy of this schema)
CREATE TABLE IF NOT EXISTS `Serie` (
  `Serie` VARCHAR(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:524,1365
CREATE TABLE IF NOT EXISTS `GruposProfesor` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL,
  `IdGrupProf` BIGINT NULL,
  `IdGrupo` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:704,1217
CREATE TABLE IF NOT EXISTS `PreguntasProfesor` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL,
  `IdPregProf` BIGINT NULL,
  `IdPregunta` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:818
CREATE TABLE IF NOT EXISTS `PruebasCurrColegio` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:1389/1470/1543 (SELECT *, never written, columns modelled on PreguntasProfesor — unsure)
CREATE TABLE IF NOT EXISTS `PruebasCurrProfesor` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL,
  `IdPruebaProf` BIGINT NULL,
  `IdPruebaBase` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:818
CREATE TABLE IF NOT EXISTS `PruebasSIMCEColegio` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:1389/1470/1543 (SELECT *, never written, columns modelled on PreguntasProfesor — unsure)
CREATE TABLE IF NOT EXISTS `PruebasSIMCEProfesor` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL,
  `IdPruebaProf` BIGINT NULL,
  `IdPruebaBase` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:818
CREATE TABLE IF NOT EXISTS `PruebasPSUColegio` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionProf.vb:1389/1470/1543 (SELECT *, never written, columns modelled on PreguntasProfesor — unsure)
CREATE TABLE IF NOT EXISTS `PruebasPSUProfesor` (
  `IdColegio` BIGINT NULL,
  `IdProfesor` BIGINT NULL,
  `Serie` VARCHAR(100) NULL,
  `IdPruebaProf` BIGINT NULL,
  `IdPruebaBase` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:384, ConexionDB.ConfigYEncuestaBase.vb:443
CREATE TABLE IF NOT EXISTS `Encuestas` (
  `IdEncuesta` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `Temas` INT NULL DEFAULT 0,
  `Preguntas` INT NULL DEFAULT 0,
  `Fecha` DATETIME NULL,
  `Opcion` INT NULL DEFAULT 0,
  `PDF` LONGBLOB NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.ConfigYEncuestaBase.vb:454
CREATE TABLE IF NOT EXISTS `EncuestasBase` (
  `IdEncuestaBase` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `IdEncuesta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.BaseDeDatosYTipos.vb:408, ConexionDB.EncuestasYPME.vb:74
CREATE TABLE IF NOT EXISTS `Tipos` (
  `IdTipo` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(200) NOT NULL,
  `Opciones` INT NULL DEFAULT 5,
  `A` VARCHAR(200) NULL,
  `B` VARCHAR(200) NULL,
  `C` VARCHAR(200) NULL,
  `D` VARCHAR(200) NULL,
  `E` VARCHAR(200) NULL,
  `F` VARCHAR(200) NULL,
  `G` VARCHAR(200) NULL,
  `H` VARCHAR(200) NULL,
  `I` VARCHAR(200) NULL,
  `J` VARCHAR(200) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.ConfigYEncuestaBase.vb:474, ConexionDB.NombresAsignaturasYOAH.vb:298
CREATE TABLE IF NOT EXISTS `Temas` (
  `IdTema` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL,
  `IdTipo` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.EncuestasYPME.vb:23
CREATE TABLE IF NOT EXISTS `PreguntasEncuestaBase` (
  `IdPregunta` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(500) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.EncuestasYPME.vb:55
CREATE TABLE IF NOT EXISTS `PreguntaEnTema` (
  `IdTema` BIGINT NOT NULL,
  `IdPregunta` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddEncuesta.vb:58, ConexionDB.ManagerYRespuestas.vb:44
CREATE TABLE IF NOT EXISTS `DistribucionEncuesta` (
  `IdEncuesta` BIGINT NOT NULL,
  `Pregunta` INT NOT NULL,
  `Tema` BIGINT NULL,
  `IdTipo` BIGINT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddEncuesta.vb:87
CREATE TABLE IF NOT EXISTS `TemasEncPers` (
  `IdEncuesta` BIGINT NOT NULL,
  `Tema` BIGINT NULL,
  `Enunciado` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:268
CREATE TABLE IF NOT EXISTS `PregsEncPers` (
  `IdEncuesta` BIGINT NOT NULL,
  `Pregunta` INT NULL DEFAULT 0,
  `Enunciado` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB2.vb:243
CREATE TABLE IF NOT EXISTS `DataEncPers` (
  `IdEncuesta` BIGINT NOT NULL,
  `Titulo` TEXT NULL,
  `Subtitulo` TEXT NULL,
  `Institucion` TEXT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.AddEncuesta.vb:118, ConexionDB.ManagerYRespuestas.vb:124
CREATE TABLE IF NOT EXISTS `ResultadosEncuesta` (
  `IdEncuesta` BIGINT NOT NULL,
  `Respuesta` VARCHAR(1000) NULL,
  `Fecha` DATETIME NULL,
  `Grupo` INT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Id-1 rows the code links new rows to and lists fall back to.
-- OAE 1: ConexionDB.CargaIndicadoresYOAE.vb:69 (O.IdOAE = 1), EjesHabs.IdOAE DEFAULT 1, lists filter IdOAE > 1.
-- Areas 1: A.IdArea=1 fallbacks, EjesHabs.IdArea DEFAULT 1.  Habilidades 1: H.IdHabilidad = 1.
-- OAH 1 / IndicadorOAH 1 / IndicadoresEvaluacion 1: ConexionDB.OAHUnidadesYCorrecciones.vb:181 (I.IdIndicador = 1), O.IdOAH = 1.
-- Unidades 1: U.IdUnidad=1.  TP_OA / TP_AprendizajeEsperado / TP_CriteriosEvaluación 1: ConexionDB.TecnicoProfesionalEdicion.vb:595, ConexionDB.PSUYEjesPME.vb:37,93.
-- Ejes 1: ConexionDB.CargaAreasYEjes.vb:161,197,228 (E.IdEje = 1 fallback) and EjesHabs.IdEje DEFAULT 1.

INSERT IGNORE INTO `Ejes` (`IdEje`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `Areas` (`IdArea`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `Habilidades` (`IdHabilidad`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `OAE` (`IdOAE`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `IndicadoresEvaluacion` (`IdIndicador`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `OAH` (`IdOAH`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `IndicadorOAH` (`IdIndicador`, `Nombre`) VALUES (1, 'Transversal');

INSERT IGNORE INTO `Unidades` (`IdUnidad`, `Nombre`) VALUES (1, 'Transversal');

-- TipoAsignatura: loadAsignaturas (ConexionDB.AlumnosCursosYProfesores.vb:158) inner-joins TipoAsignatura on Asignaturas.Tipo, and
-- CargaBase.ImportarConvPTUYAsignaturas.vb:240 / ConexionDB.UpdateDB33333YColegios.vb:155 insert Asignaturas without Tipo (default 1 here). Row 3 is the one
-- updateDB2 inserts (ConexionDB.UpdateDB2.vb:163) but cannot reach once the tables exist. The name of row 1 is a guess.

INSERT IGNORE INTO `TipoAsignatura` (`IdTipo`, `Nombre`) VALUES (1, 'General'), (3, 'Universitaria');

INSERT IGNORE INTO `TP_OA` (`IDTP_OA`, `Clave`, `Detalle`, `Tipo`) VALUES (1, 'Transversal', 'Transversal', 1);

INSERT IGNORE INTO `TP_AprendizajeEsperado` (`TP_IDAE`, `Clave`, `Detalle`) VALUES (1, 'Transversal', 'Transversal');

INSERT IGNORE INTO `TP_CriteriosEvaluación` (`TP_IDCE`, `Clave`, `Detalle`, `TP_IDAE`) VALUES (1, 'Transversal', 'Transversal', 1);

-- The grade catalogue: nothing inserts Grados; ids 1 to 8 are basic grades and 9 to 12 the
-- secondary ones (ConexionDB.Cursos.vb:67 picks 9 to 12, ConexionDB.Catalogos.vb:190 sets 1 to 12 apart).
-- Names and the subjects below are the ones isDBGradosOK and isDBAsigOK check (ConexionDB.PreguntasAbiertas.vb:193,271);
-- subject 1 is not checked, its name is a guess after the other id 1 rows.
INSERT IGNORE INTO `Grados` (`IdGrado`, `Nombre`) VALUES (1, 'Primero Básico'), (2, 'Segundo Básico'), (3, 'Tercero Básico'),
  (4, 'Cuarto Básico'), (5, 'Quinto Básico'), (6, 'Sexto Básico'), (7, 'Séptimo Básico'), (8, 'Octavo Básico'),
  (9, 'Primero Medio'), (10, 'Segundo Medio'), (11, 'Tercero Medio'), (12, 'Cuarto Medio');

INSERT IGNORE INTO `Asignaturas` (`IdAsignatura`, `Nombre`) VALUES (1, 'Transversal'), (2, 'Artes Visuales'), (3, 'Ciencias Naturales'),
  (4, 'Educación Física y Salud'), (5, 'Historia, Geografía y Ciencias Sociales'), (6, 'Lenguaje y Comunicación'), (7, 'Matemática'),
  (8, 'Música'), (9, 'Orientación'), (10, 'Tecnología'), (11, 'Inglés'), (12, 'Biología'), (13, 'Física'), (14, 'Química'),
  (15, 'Filosofía y Psicología');
