-- Deposit database: the drill-hole tables RecMin's services read and write (plainest form), one statement per line.
CREATE TABLE `sondeos` (`idsondeo` INT NOT NULL PRIMARY KEY, `sondeo` VARCHAR(50), `este` DOUBLE, `norte` DOUBLE, `elevacion` DOUBLE, `longitud` DOUBLE, `idsector` INT, `idgrupo` INT, `prioridad` INT, `plan` BOOLEAN, `cat` INT, `control` BOOLEAN, `CL ESTE` DOUBLE, `CL NORTE` DOUBLE, `CL Z` DOUBLE) ENGINE=InnoDB;
CREATE TABLE `angulos` (`idsondeo` INT, `distancia` DOUBLE, `direccion` DOUBLE, `inclinacion` DOUBLE) ENGINE=InnoDB;
CREATE TABLE `muestras` (`idsondeo` INT, `desde` DOUBLE, `hasta` DOUBLE, `elemento 1` DOUBLE) ENGINE=InnoDB;
CREATE TABLE `elementos` (`elemento` INT NOT NULL PRIMARY KEY, `nombre` VARCHAR(50), `descripcion` VARCHAR(255), `unidad` VARCHAR(20), `decimales` INT, `colores` VARCHAR(255)) ENGINE=InnoDB;
CREATE TABLE `litologia` (`idsondeo` INT, `desde` DOUBLE, `hasta` DOUBLE, `idlito` INT) ENGINE=InnoDB;
CREATE TABLE `idlitologia` (`idlito` INT NOT NULL PRIMARY KEY, `nombre corto` VARCHAR(20), `descripcion` VARCHAR(100), `color` INT) ENGINE=InnoDB;
CREATE TABLE `sectores` (`idsector` INT NOT NULL PRIMARY KEY, `sector` VARCHAR(50)) ENGINE=InnoDB;
CREATE TABLE `grupos` (`idgrupo` INT NOT NULL PRIMARY KEY, `grupo` VARCHAR(50)) ENGINE=InnoDB;
CREATE TABLE `zonas` (`idzona` INT NOT NULL PRIMARY KEY, `zona` VARCHAR(50), `color` INT) ENGINE=InnoDB;
CREATE TABLE `intersecciones` (`idsondeo` INT, `idzona` INT, `desde` DOUBLE, `hasta` DOUBLE) ENGINE=InnoDB;
CREATE TABLE `secciones` (`seccion` VARCHAR(50), `idsondeo` INT, `seleccion` BOOLEAN) ENGINE=InnoDB;
CREATE TABLE `secvis` (`nombre` VARCHAR(50)) ENGINE=InnoDB;
CREATE TABLE `permisos` (`user` VARCHAR(4), `tabla` VARCHAR(50)) ENGINE=InnoDB;
-- Three example drill holes, as the program's package check expects of each template.
INSERT INTO `sondeos` (`idsondeo`, `sondeo`, `este`, `norte`, `elevacion`, `longitud`) VALUES (1, 'DH-001', 600000.0, 4700000.0, 350.0, 120.0);
INSERT INTO `sondeos` (`idsondeo`, `sondeo`, `este`, `norte`, `elevacion`, `longitud`) VALUES (2, 'DH-002', 600050.0, 4700000.0, 352.5, 150.0);
INSERT INTO `sondeos` (`idsondeo`, `sondeo`, `este`, `norte`, `elevacion`, `longitud`) VALUES (3, 'DH-003', 600025.0, 4700050.0, 348.0, 100.0);
