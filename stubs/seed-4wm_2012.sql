-- Data of the stand-in's database 4wm_2012, which the proxy dialog's connection test reads.
CREATE TABLE matrix (PRICARID INT NOT NULL PRIMARY KEY, NOMBRE NVARCHAR(100));
INSERT INTO matrix (PRICARID, NOMBRE) VALUES (1, 'Matriz de prueba');
