-- Talnevio master database: ConexionDB.rutamaster (main_db, ConexionDB.vb:11), CargaBase cn_main
-- (central_db, CargaBase.vb:14), ConexionDB.Alcalde.vb:33 galrilor_main, and the rutacn2 / caller-supplied
-- master connections (tryLogin ConexionDB.vb:74, checkLogin ConexionDB.EnsayosPTUYLogin.vb:313-362, ConexionDB.PermisosYResultadosColegio.vb).
-- No CREATE DATABASE / USE.
SET NAMES utf8mb4;

-- ConexionDB.EnsayosPTUYLogin.vb:313,320, ConexionDB.vb:74 (MaxUser), ConexionDB.Alcalde.vb:33,255, ConexionDB.CantidadPreguntas.vb:443 (JaldaviaEduca)
-- No Rut/IdManager/lower-case nombre clash: ConexionDB.EnsayosPTUYLogin.vb:362 selects an unqualified Rut from Clientes C, Manager,
-- and ConexionDB.Alcalde.vb:59 an unqualified nombre/IdManager from RelManSubCliente R, Clientes C.
CREATE TABLE IF NOT EXISTS `Clientes` (
  `IdCliente` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Nombre` VARCHAR(255) NOT NULL,
  `Pass` VARCHAR(255) NOT NULL DEFAULT '',
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  `MaxUser` INT NOT NULL DEFAULT 1,
  `Curr` TINYINT(1) NOT NULL DEFAULT 0,
  `PSU` TINYINT(1) NOT NULL DEFAULT 0,
  `SIMCE` TINYINT(1) NOT NULL DEFAULT 0,
  `PME` TINYINT(1) NOT NULL DEFAULT 0,
  `Enc` TINYINT(1) NOT NULL DEFAULT 0,
  `Test` TINYINT(1) NOT NULL DEFAULT 0,
  `Full` TINYINT(1) NOT NULL DEFAULT 0,
  `Remedial` TINYINT(1) NOT NULL DEFAULT 0,
  `Planificador` TINYINT(1) NOT NULL DEFAULT 0,
  `TP` TINYINT(1) NOT NULL DEFAULT 0,
  `PTU` TINYINT(1) NOT NULL DEFAULT 0,
  `Online` TINYINT(1) NOT NULL DEFAULT 0,
  `Universitario` TINYINT(1) NOT NULL DEFAULT 0,
  `JaldaviaEduca` TINYINT(1) NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarProfesoresWebYConv.vb:23 (SELECT * + positional Rows.Add of 4 values at line 178: IdProfesor, Rut, Correo, Pass), ConexionDB.ConfigYEncuestaBase.vb:310, ConexionDB.AgregaAsignaturasYProfesores.vb:117, ConexionDB.EnsayosPTUYLogin.vb:320 (login by Correo)
CREATE TABLE IF NOT EXISTS `Profesores` (
  `IdProfesor` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Rut` VARCHAR(12) NOT NULL,
  `Correo` VARCHAR(100) NULL,
  `Pass` VARCHAR(100) NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarProfesoresWebYConv.vb:29, ConexionDB.PermisosYResultadosColegio.vb:160 (INSERT INTO RelProfClien VALUES (id, id) without a column list: exactly these two columns, in this order)
CREATE TABLE IF NOT EXISTS `RelProfClien` (
  `IdProfesor` BIGINT NOT NULL,
  `IdCliente` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnos.vb:65 (SELECT * + positional Rows.Add of 5 values at line 312: IdAlumno, Rut, Correo, Pass, <5th>), CargaBase.ImportarAlumnosSIGE.vb:232,268, ConexionDB.AlumnosYEjesTP.vb:235
-- Correo is unique: ConexionDB.AlumnosCursosYProfesores.vb:399 and CargaBase.ImportarAlumnos53.vb:128 find an existing account by the failed INSERT, CargaBase.ImportarAlumnos.vb:263 loads it as unique.
CREATE TABLE IF NOT EXISTS `Alumnos` (
  `IdAlumno` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Rut` VARCHAR(12) NOT NULL,
  `Correo` VARCHAR(100) NULL,
  `Pass` VARCHAR(100) NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1,
  UNIQUE KEY `Correo` (`Correo`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- CargaBase.ImportarAlumnos.vb:71, CargaBase.ImportarAlumnosSIGE.vb:300
CREATE TABLE IF NOT EXISTS `RelAlumClien` (
  `IdAlumno` BIGINT NOT NULL,
  `IdCliente` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.vb:74,112,127,156 (BBSN = baseboard serial, Cola 0 = active)
CREATE TABLE IF NOT EXISTS `Conteo` (
  `IdProfesor` BIGINT NOT NULL,
  `IdCliente` BIGINT NOT NULL,
  `BBSN` VARCHAR(255) NULL,
  `Cola` INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.ManagerYRespuestas.vb:378, ConexionDB.PermisosYResultadosColegio.vb:17,32,91
CREATE TABLE IF NOT EXISTS `Manager` (
  `IdManager` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `Rut` VARCHAR(12) NULL,
  `Correo` VARCHAR(100) NULL,
  `Nombre` VARCHAR(255) NULL,
  `Pass` VARCHAR(100) NULL,
  `Activo` TINYINT(1) NOT NULL DEFAULT 1
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.ManagerYRespuestas.vb:396, ConexionDB.Alcalde.vb:137,159,179, ConexionDB.EnsayosPTUYLogin.vb:362
CREATE TABLE IF NOT EXISTS `RelManagerCliente` (
  `IdManager` BIGINT NOT NULL,
  `IdCliente` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ConexionDB.Alcalde.vb:59,74,137, ConexionDB.EnsayosPTUYLogin.vb:362, ConexionDB.PermisosYResultadosColegio.vb:91
CREATE TABLE IF NOT EXISTS `RelManSubCliente` (
  `IdManager` BIGINT NOT NULL,
  `IdCliente` BIGINT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
