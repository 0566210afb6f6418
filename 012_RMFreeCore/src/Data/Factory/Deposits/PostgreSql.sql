-- Deposit database: the drill-hole tables RecMin's services read and write (plainest form), one statement per line.
CREATE TABLE "sondeos" ("idsondeo" INTEGER NOT NULL PRIMARY KEY, "sondeo" VARCHAR(50), "este" DOUBLE PRECISION, "norte" DOUBLE PRECISION, "elevacion" DOUBLE PRECISION, "longitud" DOUBLE PRECISION, "idsector" INTEGER, "idgrupo" INTEGER, "prioridad" INTEGER, "plan" BOOLEAN, "cat" INTEGER, "control" BOOLEAN, "CL ESTE" DOUBLE PRECISION, "CL NORTE" DOUBLE PRECISION, "CL Z" DOUBLE PRECISION);
CREATE TABLE "angulos" ("idsondeo" INTEGER, "distancia" DOUBLE PRECISION, "direccion" DOUBLE PRECISION, "inclinacion" DOUBLE PRECISION);
CREATE TABLE "muestras" ("idsondeo" INTEGER, "desde" DOUBLE PRECISION, "hasta" DOUBLE PRECISION, "elemento 1" DOUBLE PRECISION);
CREATE TABLE "elementos" ("elemento" INTEGER NOT NULL PRIMARY KEY, "nombre" VARCHAR(50), "descripcion" VARCHAR(255), "unidad" VARCHAR(20), "decimales" INTEGER, "colores" VARCHAR(255));
CREATE TABLE "litologia" ("idsondeo" INTEGER, "desde" DOUBLE PRECISION, "hasta" DOUBLE PRECISION, "idlito" INTEGER);
CREATE TABLE "idlitologia" ("idlito" INTEGER NOT NULL PRIMARY KEY, "nombre corto" VARCHAR(20), "descripcion" VARCHAR(100), "color" INTEGER);
CREATE TABLE "sectores" ("idsector" INTEGER NOT NULL PRIMARY KEY, "sector" VARCHAR(50));
CREATE TABLE "grupos" ("idgrupo" INTEGER NOT NULL PRIMARY KEY, "grupo" VARCHAR(50));
CREATE TABLE "zonas" ("idzona" INTEGER NOT NULL PRIMARY KEY, "zona" VARCHAR(50), "color" INTEGER);
CREATE TABLE "intersecciones" ("idsondeo" INTEGER, "idzona" INTEGER, "desde" DOUBLE PRECISION, "hasta" DOUBLE PRECISION);
CREATE TABLE "secciones" ("seccion" VARCHAR(50), "idsondeo" INTEGER, "seleccion" BOOLEAN);
CREATE TABLE "secvis" ("nombre" VARCHAR(50));
CREATE TABLE "permisos" ("user" VARCHAR(4), "tabla" VARCHAR(50));
-- Three example drill holes, as the program's package check expects of each template.
INSERT INTO "sondeos" ("idsondeo", "sondeo", "este", "norte", "elevacion", "longitud") VALUES (1, 'DH-001', 600000.0, 4700000.0, 350.0, 120.0);
INSERT INTO "sondeos" ("idsondeo", "sondeo", "este", "norte", "elevacion", "longitud") VALUES (2, 'DH-002', 600050.0, 4700000.0, 352.5, 150.0);
INSERT INTO "sondeos" ("idsondeo", "sondeo", "este", "norte", "elevacion", "longitud") VALUES (3, 'DH-003', 600025.0, 4700050.0, 348.0, 100.0);
