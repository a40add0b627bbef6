-- Datos de muestra para el ejemplo: sirven a la base Access y a la del servidor SQL
DELETE FROM usuarios;
DELETE FROM Sistemas;
DELETE FROM Agencias;
DELETE FROM AgenciasDatos;
DELETE FROM AgenciasSistemas;
DELETE FROM AgenciasEquipos;
DELETE FROM AgenciasEquiposSistemas;
INSERT INTO usuarios (id, usuario, pass, nivel, nombres, apellido, sector, habilitado) VALUES (1, 'admin', 'admin', 1, 'Ana', 'Perez', 1, 1);
INSERT INTO Sistemas (ID, Nombre, ColorBoton, OrdenSistema) VALUES (1, 'Ventas', '255,0,128,0,', 1);
INSERT INTO Sistemas (ID, Nombre, ColorBoton, OrdenSistema) VALUES (2, 'Stock', '255,200,0,0,', 2);
INSERT INTO Agencias (ID, Nombre, CodPrincipal) VALUES (7, 'Centro', 'C7');
INSERT INTO AgenciasDatos (ID, Telefono, Encargado) VALUES (7, '341-555', 'Eva');
INSERT INTO AgenciasSistemas (ID, Agencia, Sistema, CodAgencia) VALUES (1, 7, 1, 'V7');
INSERT INTO AgenciasEquipos (ID, Agencia, Nombre, Ubicacion) VALUES (1, 7, 'CAJA1', 'Frente');
INSERT INTO AgenciasEquiposSistemas (ID, Agencia, Equipo, Sistema, NroCarpeta) VALUES (1, 7, 1, 1, 3);
