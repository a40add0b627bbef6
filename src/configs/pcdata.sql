-- Esquema de la base local del equipo (configs\pcdata.data)
CREATE TABLE Agencia (ID INTEGER DEFAULT 0, Nombre TEXT, CodPrincipal TEXT, CodPlu TEXT, CodEnco TEXT);
CREATE TABLE AgenciaDatos (ID INTEGER DEFAULT 0, Telefono TEXT, Celular TEXT, Encargado TEXT, Direccion TEXT, Localidad TEXT, CP TEXT, Provincia TEXT, Correo TEXT);
CREATE TABLE AgenciaEquipo (ID INTEGER DEFAULT 0, Agencia INTEGER DEFAULT 0, Nombre TEXT, Ubicacion TEXT);
CREATE TABLE AgenciaSistemas (ID INTEGER DEFAULT 0, Agencia INTEGER DEFAULT 0, Sistema INTEGER DEFAULT 0, CodAgencia TEXT, CodEmpresa TEXT, CodDefecto TEXT);
CREATE TABLE AgenciaEquipoSistemas (ID INTEGER DEFAULT 0, Agencia INTEGER DEFAULT 0, Equipo INTEGER DEFAULT 0, Sistema INTEGER DEFAULT 0, CodAgencia TEXT, CodEmpresa TEXT, CodDefecto TEXT, NroCarpeta INTEGER DEFAULT 0);
CREATE TABLE Sistemas (ID INTEGER DEFAULT 0, Nombre TEXT, EmpresaPath TEXT, ColorBoton TEXT, ODBC1 INTEGER DEFAULT 0, ODBC2 INTEGER DEFAULT 0, TipoSistema INTEGER DEFAULT 0, WebDescarga INTEGER DEFAULT 0, PathSistema TEXT, Habilitado INTEGER DEFAULT 0, OrdenSistema INTEGER DEFAULT 0);
CREATE TABLE ODBC (ID INTEGER DEFAULT 0, Nombre TEXT, Base TEXT, IPDns TEXT, Puerto INTEGER DEFAULT 0, Usuario TEXT, Ping INTEGER DEFAULT 0, Habilitado INTEGER DEFAULT 0);
CREATE TABLE Paginas (ID INTEGER DEFAULT 0, Nombre TEXT, Web TEXT);
CREATE TABLE Descargas (ID INTEGER DEFAULT 0, Web INTEGER DEFAULT 0, Nombre TEXT, FolioDescarga TEXT);
CREATE TABLE PathsSistemas (ID INTEGER DEFAULT 0, TipoSistema INTEGER DEFAULT 0, Path TEXT, Ejecutable TEXT, Ini TEXT);
CREATE TABLE TiposSistema (ID INTEGER DEFAULT 0, Nombre TEXT, IniSistema INTEGER DEFAULT 0);
CREATE TABLE Impresoras (Sistema INTEGER DEFAULT 0, Empresa TEXT, Tipo TEXT);
CREATE TABLE Impresora (ID INTEGER DEFAULT 0, Impresora TEXT);
CREATE TABLE Conexiones (ID INTEGER DEFAULT 0);
CREATE TABLE usuarioBD (id INTEGER DEFAULT 0, ip TEXT, puerto INTEGER DEFAULT 0, base TEXT, usuario TEXT, pass TEXT, tipoConex INTEGER DEFAULT 0, ConexEncript TEXT);
INSERT INTO usuarioBD (id, ip, puerto, base, usuario, pass, tipoConex) VALUES (0, '127.0.0.1', 1433, 'CommanderNet', 'proximo', '<password>', 0);
