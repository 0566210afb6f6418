-- Deposit database: the drill-hole tables RecMin's services read and write (plainest form), one statement per line.
CREATE TABLE [sondeos] ([idsondeo] LONG NOT NULL PRIMARY KEY, [sondeo] TEXT(50), [este] DOUBLE, [norte] DOUBLE, [elevacion] DOUBLE, [longitud] DOUBLE, [idsector] LONG, [idgrupo] LONG, [prioridad] LONG, [plan] BIT, [cat] LONG, [control] BIT, [CL ESTE] DOUBLE, [CL NORTE] DOUBLE, [CL Z] DOUBLE);
CREATE TABLE [angulos] ([idsondeo] LONG, [distancia] DOUBLE, [direccion] DOUBLE, [inclinacion] DOUBLE);
CREATE TABLE [muestras] ([idsondeo] LONG, [desde] DOUBLE, [hasta] DOUBLE, [elemento 1] DOUBLE);
CREATE TABLE [elementos] ([elemento] LONG NOT NULL PRIMARY KEY, [nombre] TEXT(50), [descripcion] TEXT(255), [unidad] TEXT(20), [decimales] LONG, [colores] TEXT(255));
CREATE TABLE [litologia] ([idsondeo] LONG, [desde] DOUBLE, [hasta] DOUBLE, [idlito] LONG);
CREATE TABLE [idlitologia] ([idlito] LONG NOT NULL PRIMARY KEY, [nombre corto] TEXT(20), [descripcion] TEXT(100), [color] LONG);
CREATE TABLE [sectores] ([idsector] LONG NOT NULL PRIMARY KEY, [sector] TEXT(50));
CREATE TABLE [grupos] ([idgrupo] LONG NOT NULL PRIMARY KEY, [grupo] TEXT(50));
CREATE TABLE [zonas] ([idzona] LONG NOT NULL PRIMARY KEY, [zona] TEXT(50), [color] LONG);
CREATE TABLE [intersecciones] ([idsondeo] LONG, [idzona] LONG, [desde] DOUBLE, [hasta] DOUBLE);
CREATE TABLE [secciones] ([seccion] TEXT(50), [idsondeo] LONG, [seleccion] BIT);
CREATE TABLE [secvis] ([nombre] TEXT(50));
CREATE TABLE [permisos] ([user] TEXT(4), [tabla] TEXT(50));
-- Three example drill holes, as the program's package check expects of each template.
INSERT INTO [sondeos] ([idsondeo], [sondeo], [este], [norte], [elevacion], [longitud]) VALUES (1, 'DH-001', 600000.0, 4700000.0, 350.0, 120.0);
INSERT INTO [sondeos] ([idsondeo], [sondeo], [este], [norte], [elevacion], [longitud]) VALUES (2, 'DH-002', 600050.0, 4700000.0, 352.5, 150.0);
INSERT INTO [sondeos] ([idsondeo], [sondeo], [este], [norte], [elevacion], [longitud]) VALUES (3, 'DH-003', 600025.0, 4700050.0, 348.0, 100.0);
