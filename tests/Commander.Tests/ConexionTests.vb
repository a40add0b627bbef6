Imports Estructuras.AdminStructures
Imports Estructuras.AgenStructures
Imports Estructuras.ConexStructure

''' <summary>
''' Each test starts with fresh database copies and no saved connection data, so Conexion works
''' against the local Access file.
''' </summary>
Public Class ConexionTests
    Inherits ConBasesNuevas

    Private ReadOnly c As New Conexion

    ''' <summary>
    ''' Builds an enabled user with level 1 and sector 2. The surname contains an apostrophe to
    ''' check that text is quoted in the SQL.
    ''' </summary>
    Private Function Usuario(nombre As String, pass As String) As DatosUsuario
        Return New DatosUsuario With {.Nombre = "Ana", .Apellido = "O'Neil", .nivel = 1, .Sector = 2, .habilitado = 1,
                                      .datosLogon = New DatosLogin With {.usr = nombre, .pass = pass}}
    End Function

    ''' <summary>
    ''' Wraps Login, whose returned id tells success (a positive id) from the -1, -2 and -3 failure
    ''' cases.
    ''' </summary>
    Private Function Entrar(nombre As String, pass As String) As DatosUsuario
        Return c.Login(New DatosLogin With {.usr = nombre, .pass = pass})
    End Function

    <Fact>
    Public Sub DatosDeConexion_SeEncriptanAlGuardarYSeDesencriptan()
        Dim tipeados As New ConexionBaseDatos With {.tipoConexion = TiposConexion.SqlExpress, .IP = "servidor", .Puerto = 1433,
                                                    .NombreBase = "commander", .Usuario = "sa", .Pass = "clave"}
        ' SetConexionBD stores an encrypted copy: LeerDatosConexion returns Encriptada True and a
        ' Pass different from the one given.
        c.SetConexionBD = tipeados
        Dim guardados As ConexionBaseDatos = c.LeerDatosConexion
        Assert.True(guardados.Encriptada)
        Assert.NotEqual("clave", guardados.Pass)
        ' TestearDatos returns True for the encrypted record and False for the same data typed in
        ' plain.
        Assert.True(c.TestearDatos(guardados))
        Assert.False(c.TestearDatos(tipeados))
        ' DesencriptarDatos returns a plain copy with Encriptada cleared.
        Dim claros As ConexionBaseDatos = c.DesencriptarDatos(guardados)
        Assert.Equal({"servidor", "commander", "sa", "clave"}, {claros.IP, claros.NombreBase, claros.Usuario, claros.Pass})
        Assert.False(claros.Encriptada)

        ' These setters change one field each, and the next read returns the values as they were
        ' set.
        c.ConexionDNS = "otro"
        c.ConexionPuerto = 1500
        c.NombreBaseDatos = "base2"
        c.UsuarioBaseDatos = "yo"
        Dim leidos As ConexionBaseDatos = c.LeerDatosConexion
        Assert.Equal({"otro", "base2", "yo"}, {leidos.IP, leidos.NombreBase, leidos.Usuario})
        Assert.Equal(1500, leidos.Puerto)
        ' GetTipoConexionString follows the connection type, and ConexionEsSql = False switches it
        ' to the Access text.
        Assert.Equal("Conectado a SQL Server", c.GetTipoConexionString)
        c.ConexionEsSql = False
        Assert.Equal("Conectado a Access", c.GetTipoConexionString)

        ' Unlike SetConexionBD, DatosConexionSQL stores the record as given, so the plain password
        ' is read back.
        c.DatosConexionSQL = tipeados
        Assert.Equal("clave", c.LeerDatosConexion.Pass)
    End Sub

    <Fact>
    Public Sub DatosDeAccess_SoloSeMarcanEncriptados()
        ' For an Acces record, EncriptarDatos only sets Encriptada and leaves Pass in clear, and
        ' DesencriptarDatos only clears the flag.
        Dim access As New ConexionBaseDatos With {.tipoConexion = TiposConexion.Acces, .Pass = "clave"}
        Assert.Equal("clave", c.EncriptarDatos(access).Pass)
        Assert.True(c.EncriptarDatos(access).Encriptada)
        Assert.False(c.DesencriptarDatos(access).Encriptada)
    End Sub

    <Fact>
    Public Sub Conectar_AlArchivoAccess()
        ' With no saved settings Conectar opens the Access file copied by the base class, and
        ' GetErrNumber stays 0.
        Assert.True(c.Conectar())
        Assert.Equal(0, c.GetErrNumber)
        Assert.True(c.TestConexion(New ConexionBaseDatos With {.tipoConexion = TiposConexion.Acces}))
        Assert.Equal("Conectado a Access", c.GetTipoConexionString)
        ' Repeated NuevoID calls must not leave database files open.
        Assert.True(ArchivosQueQuedanAbiertos(Sub() c.NuevoID("sectores")) < 5)
    End Sub

    <Fact>
    Public Sub Conectar_SinArchivo_DaElError()
        ' Without the database file Conectar returns False, sets error number 1, and puts the
        ' reason after a fixed prefix in the detail.
        File.Delete(Path.Combine(Application.StartupPath, "bd/commander.accdb"))
        Assert.False(c.Conectar())
        Assert.Equal(1, c.GetErrNumber)
        Assert.Equal("No se conecto por: No se encuentra el archivo de base de datos", c.GetErrorDetail)
        ' When the connection fails, Login returns -3. errClear then resets the error detail to an
        ' empty string.
        Assert.Equal(-3, Entrar("a", "b").id)
        c.errClear()
        Assert.Equal("", c.GetErrorDetail)
    End Sub

    <Fact>
    Public Sub ForzarError_HaceFallarCadaLlamada()
        ' After ForzarError each call fails: Conectar reports the forced error, ConectarTest
        ' returns False even for a blank record, NuevoID returns -1 and CargarSistemas returns an
        ' empty list.
        c.ForzarError()
        Assert.False(c.Conectar())
        Assert.Equal("No se conecto por: ErrorForzado", c.GetErrorDetail)
        Assert.Equal(1, c.GetErrNumber)
        Assert.False(c.ConectarTest(New ConexionBaseDatos))
        Assert.Equal(-1, c.NuevoID("usuarios"))
        Assert.Empty(c.CargarSistemas())
    End Sub

    <Fact>
    Public Sub FalloDelServidor_VaAlLogConLosDatosPrivadosOcultos()
        c.SetLoggingPath()
        ' The data is encrypted first because TestConexion takes the encrypted form, the same one
        ' Program passes from LeerDatosConexion. Port 1 on the local address is expected to refuse
        ' the connection.
        Dim datos As ConexionBaseDatos = c.EncriptarDatos(New ConexionBaseDatos With {.tipoConexion = TiposConexion.SqlExpress,
            .IP = "127.0.0.1", .Puerto = 1, .NombreBase = "basesecreta", .Usuario = "usuariosecreto", .Pass = "clavesecreta"})
        Assert.False(c.TestConexion(datos))
        Assert.Equal(1, c.GetErrNumber)
        Dim log As String = File.ReadAllText(ArchivoLog)
        Assert.Contains("Conexion_ext", log)
        ' All four connection values are masked in the logged connection string, and no part of
        ' the real data appears in the log.
        Assert.Contains("data source=(Datos Privados); initial catalog=(Datos Privados); user id=(Datos Privados); password=(Datos Privados)", log)
        Assert.DoesNotContain("secret", log)
    End Sub

    <Fact>
    Public Sub NuevoID_EsElMayorMasUno()
        ' NuevoID is the highest ID plus one: 1 on an empty table, 3 after two sectors. A table
        ' that does not exist also gives 1, not -1.
        Assert.Equal(1, c.NuevoID("sectores"))
        c.GuardarSector("Caja")
        c.GuardarSector("Ventas")
        Assert.Equal(3, c.NuevoID("sectores"))
        Assert.Equal(1, c.NuevoID("TablaQueNoExiste"))
    End Sub

    <Fact>
    Public Sub Login_DistingueCadaCaso()
        ' While no enabled user exists, Login returns -2, even when a disabled user has the right
        ' password.
        Assert.Equal(-2, Entrar("ana", "1234").id)
        Dim deshabilitado As DatosUsuario = Usuario("ana", "1234")
        deshabilitado.habilitado = 0
        c.GuardarNuevoUsuario(deshabilitado)
        Assert.Equal(-2, Entrar("ana", "1234").id)
        c.GuardarNuevoUsuario(Usuario("luis", "abcd"))
        ' Once an enabled user exists, a wrong password and an unknown user both give -1.
        Assert.Equal(-1, Entrar("luis", "1234").id)
        Assert.Equal(-1, Entrar("nadie", "abcd").id)
        Dim entro As DatosUsuario = Entrar("luis", "abcd")
        ' The id is 2 because the disabled user took 1. The returned record carries the stored
        ' name fields, login, level and sector.
        Assert.Equal(2, entro.id)
        Assert.Equal("O'Neil", entro.Apellido)
        Assert.Equal("luis", entro.datosLogon.usr)
        Assert.Equal(1, entro.nivel)
        Assert.Equal(2, entro.Sector)
    End Sub

    <Fact>
    Public Sub Usuarios_AltaEdicionYClaves()
        Assert.True(c.GuardarNuevoUsuario(Usuario("ana", "1")))
        Dim jefe As DatosUsuario = Usuario("jefe", "2")
        jefe.nivel = 0
        Assert.True(c.GuardarNuevoUsuario(jefe))
        ' A new user (id 0) whose login name already exists is rejected with False.
        Assert.False(c.GuardarNuevoUsuario(Usuario("ana", "otra")))

        Dim lista As List(Of DatosUsuario) = c.CargarDatosUsuarios()
        ' The expected list has the level-0 user first, although it was added second.
        Assert.Equal({"jefe", "ana"}, lista.Select(Function(u) u.datosLogon.usr))

        Dim ana As DatosUsuario = lista(1)
        ana.Nombre = "Anabel"
        ana.habilitado = 1
        ana.datosLogon.pass = "nueva"
        ' Saving a loaded user, which carries its id, updates the stored row, including the name
        ' and the password.
        Assert.True(c.GuardarNuevoUsuario(ana))
        Assert.Equal("Anabel", Entrar("ana", "nueva").Nombre)

        ana.Nombre = "No se guarda"
        ana.datosLogon.pass = "reseteada"
        ana.datosLogon.ResetPass = 1
        ' With ResetPass = 1 only the password is stored, so the name change is dropped.
        Assert.True(c.GuardarNuevoUsuario(ana))
        Assert.Equal("Anabel", Entrar("ana", "reseteada").Nombre)

        ana.datosLogon.pass = "cambiada"
        ' CambiarPass replaces the password: the old one now gives -1 and the new one logs in as
        ' the same id.
        Assert.True(c.CambiarPass(ana))
        Assert.Equal(-1, Entrar("ana", "reseteada").id)
        Assert.Equal(ana.id, Entrar("ana", "cambiada").id)
    End Sub

    <Fact>
    Public Sub Areas_SeAgreganYListan()
        Assert.True(c.GuardarSector("Caja"))
        Assert.True(c.GuardarSector("Ventas"))
        Dim areas As List(Of Sector) = c.CargarListadoAreas()
        ' Areas are listed from the highest id down, and new areas are saved as enabled.
        Assert.Equal({"Ventas", "Caja"}, areas.Select(Function(a) a.Nombre))
        Assert.Equal({2, 1}, areas.Select(Function(a) a.id))
        Assert.All(areas, Sub(a) Assert.Equal(1, a.habilitado))
        c.ForzarError()
        ' After ForzarError the list is empty rather than an exception.
        Assert.Empty(c.CargarListadoAreas())
    End Sub

    <Fact>
    Public Sub Niveles_GuardanYCarganSusPermisos()
        Dim operador As New nivel With {.nombre = "Operador", .Tipousuario = 2, .habilitado = 1,
                                         .permisos = New List(Of Permiso) From {CType(3, Permiso), CType(1, Permiso)}}
        Dim admin As New nivel With {.nombre = "Admin", .Tipousuario = 1, .habilitado = 1, .permisos = New List(Of Permiso)}
        Assert.True(c.GuardarNivel(operador))
        Assert.True(c.GuardarNivel(admin))
        Dim niveles As List(Of nivel) = c.CargarNiveles()
        ' Levels are listed by name, and permissions saved as 3, 1 come back sorted as 1, 3.
        Assert.Equal({"Admin", "Operador"}, niveles.Select(Function(n) n.nombre))
        Assert.Empty(niveles(0).permisos)
        Assert.Equal({1, 3}, niveles(1).permisos.Select(Function(p) CInt(p)))

        operador = niveles(1)
        operador.nombre = "Cajero"
        operador.permisos = New List(Of Permiso) From {CType(2, Permiso)}
        ' Saving a loaded level, which carries its id, updates its name and replaces its
        ' permissions instead of adding to them.
        c.GuardarNivel(operador)
        Dim cajero As nivel = c.CargarNiveles()(1)
        Assert.Equal("Cajero", cajero.nombre)
        Assert.Equal({2}, cajero.permisos.Select(Function(p) CInt(p)))

        ' borrar_permiso_nivel removes every permission of the level but keeps the level itself.
        Assert.True(c.borrar_permiso_nivel(cajero.id))
        Assert.Empty(c.CargarNiveles()(1).permisos)

        ' Drops the permisos table through a separate connection, so that GuardarNivel fails when
        ' it writes permissions and returns False.
        Dim bd As New ADODB.Connection With {.ConnectionString = "provider=microsoft.ace.oledb.12.0;data source=" & Path.Combine(Application.StartupPath, "bd/commander.accdb")}
        bd.Open()
        Call New ADODB.Recordset().Open("Drop table permisos", bd)
        bd.Close()
        Assert.False(c.GuardarNivel(New nivel With {.nombre = "Sin permisos", .permisos = New List(Of Permiso) From {CType(1, Permiso)}}))
        c.ForzarError()
        Assert.False(c.borrar_permiso_nivel(cajero.id))
    End Sub

    <Fact>
    Public Sub PaginasWeb_SeAgreganEditanYListan()
        c.AgregarPaginaWeb(New PaginaWeb With {.Nombre = "Inicio", .Web = "http://inicio"})
        c.AgregarPaginaWeb(New PaginaWeb With {.Nombre = "Ayuda", .Web = "http://ayuda"})
        ' ID 0 adds a row, while ID 1 edits the first row in place, so the edited page keeps its
        ' position in the list.
        c.AgregarPaginaWeb(New PaginaWeb With {.ID = 1, .Nombre = "Portal", .Web = "http://portal"})
        Dim paginas As List(Of PaginaWeb) = c.CargarPaginasWeb()
        Assert.Equal({"Portal", "Ayuda"}, paginas.Select(Function(p) p.Nombre))
        Assert.Equal("http://portal", paginas(0).Web)
    End Sub

    <Fact>
    Public Sub PaginasDescarga_SeAgreganEditanYListan()
        c.AgregarPaginaDescarga(New PaginaDescarga With {.Nombre = "Ventas", .Web = 1, .FolioDescarga = "/ventas"})
        c.AgregarPaginaDescarga(New PaginaDescarga With {.Nombre = "Stock", .Web = 2, .FolioDescarga = "/stock"})
        ' Editing ID 2 replaces its name, its Web number and its folder text.
        c.AgregarPaginaDescarga(New PaginaDescarga With {.ID = 2, .Nombre = "Depositos", .Web = 3, .FolioDescarga = "/dep"})
        Dim descargas As List(Of PaginaDescarga) = c.CargarPaginasDescarga()
        Assert.Equal({"Ventas", "Depositos"}, descargas.Select(Function(d) d.Nombre))
        Assert.Equal(3, descargas(1).Web)
        Assert.Equal("/dep", descargas(1).FolioDescarga)
    End Sub

    <Fact>
    Public Sub Paths_SeAgreganYListanPorPath()
        ' AgregarPath returns 0 for each add, not the new ID. The stored IDs are 1 and 2 in the
        ' order the rows were added.
        Assert.Equal(0, c.AgregarPath(New PathSistema With {.Tipo = 2, .Nombre = "C:\ventas", .ArchivoExe = "ventas.exe", .ArchivoIni = "ventas.ini"}))
        Assert.Equal(0, c.AgregarPath(New PathSistema With {.Tipo = 1, .Nombre = "C:\stock", .ArchivoExe = "stock.exe", .ArchivoIni = "stock.ini"}))
        Dim paths As List(Of PathSistema) = c.CargarPaths()
        Assert.Equal({"C:\ventas", "C:\stock"}, paths.Select(Function(p) p.Nombre))
        Assert.Equal({1, 2}, paths.Select(Function(p) p.ID))
        Assert.Equal(2, paths(0).Tipo)
        Assert.Equal("ventas.ini", paths(0).ArchivoIni)
    End Sub

    <Fact>
    Public Sub TiposSistema_SeAgreganEditanYListan()
        ' Adds return the new ID and an edit returns the edited row's ID.
        Assert.Equal(1, c.AgregarTipoSistema(New TipoSistema With {.Nombre = "Gestion", .IdIni = 4}))
        Assert.Equal(2, c.AgregarTipoSistema(New TipoSistema With {.Nombre = "Web", .IdIni = 5}))
        Assert.Equal(1, c.AgregarTipoSistema(New TipoSistema With {.ID = 1, .Nombre = "Escritorio", .IdIni = 6}))
        Dim tipos As List(Of TipoSistema) = c.CargarTiposSistema()
        ' The expected order puts the added type before the edited one, and the edit stores the
        ' new IdIni 6.
        Assert.Equal({"Web", "Escritorio"}, tipos.Select(Function(t) t.Nombre))
        Assert.Equal(6, tipos(1).IdIni)
    End Sub

    <Fact>
    Public Sub ODBCs_SeGuardanEditanYListan()
        Assert.True(c.GuardarNuevoODBC(New ODBCConexion With {.Nombre = "Ventas", .BASEDefecto = "ventas", .IPDns = "srv1", .Puerto = 1433, .Usuario = "u1", .ping = 1, .Habilitada = 1}))
        Assert.True(c.GuardarNuevoODBC(New ODBCConexion With {.Nombre = "Stock", .BASEDefecto = "stock", .IPDns = "srv2", .Puerto = 1434, .Usuario = "u2"}))
        ' Editing ID 2 overwrites every field. Habilitada was left at 0 in this record, so it is
        ' saved as 0.
        Assert.True(c.GuardarNuevoODBC(New ODBCConexion With {.ID = 2, .Nombre = "Stock", .BASEDefecto = "stock", .IPDns = "srv3", .Puerto = 1500, .Usuario = "u3", .ping = 1}))
        Dim odbcs As List(Of ODBCConexion) = c.CargarODBCs()
        Assert.Equal({"Ventas", "Stock"}, odbcs.Select(Function(o) o.Nombre))
        Assert.Equal({"srv3", "u3"}, {odbcs(1).IPDns, odbcs(1).Usuario})
        Assert.Equal({1500, 1, 0}, {odbcs(1).Puerto, odbcs(1).ping, odbcs(1).Habilitada})
    End Sub

    <Fact>
    Public Sub Sistemas_GuardanColorYOrden()
        Dim ventas As New Sistema With {.Nombre = "Ventas", .EmpresaPath = "C:\emp", .CBODBC1 = 1, .CBODBC2 = 2, .TipoSistema = 3,
                                        .WebDescarga = 4, .PathSistema = "C:\ventas", .Habilitado = 1, .Orden_Carga = 2}
        ventas.ColorBoton.A = 255
        ventas.ColorBoton.R = 10
        ventas.ColorBoton.G = 20
        ventas.ColorBoton.B = 30
        Assert.True(c.AgregarSistema(ventas))
        ' Stock has Orden_Carga 1, so it is listed before Ventas even though it was added later.
        Assert.True(c.AgregarSistema(New Sistema With {.Nombre = "Stock", .Orden_Carga = 1}))
        Dim sistemas As List(Of Sistema) = c.CargarSistemas()
        Assert.Equal({"Stock", "Ventas"}, sistemas.Select(Function(s) s.Nombre))
        Dim leido As Sistema = sistemas(1)
        Assert.Equal({255, 10, 20, 30}, {leido.ColorBoton.A, leido.ColorBoton.R, leido.ColorBoton.G, leido.ColorBoton.B})
        Assert.Equal({1, 2, 3, 4, 1, 2}, {leido.CBODBC1, leido.CBODBC2, leido.TipoSistema, leido.WebDescarga, leido.Habilitado, leido.Orden_Carga})

        ' Saving the loaded system keeps its ID, so this is an edit. Orden_Carga 0 moves it to the
        ' front of the list, which is why index 0 is read below.
        leido.Orden_Carga = 0
        leido.ColorBoton.G = 99
        Assert.True(c.AgregarSistema(leido))
        Assert.Equal(99, c.CargarSistemas()(0).ColorBoton.G)
    End Sub

    <Fact>
    Public Sub Agencias_ConSusDatosYProgreso()
        Dim progreso As New List(Of Integer)
        ' The handler collects the second argument of every SetProgreso event, so the test can
        ' check which steps reported.
        AddHandler c.SetProgreso, Sub(texto, modulo) progreso.Add(modulo)
        Assert.Equal(1, c.AgregarAgencia(New Agencia With {.Nombre = "Norte", .CodAge = "N1", .CodEnco = "E1", .CodPlu = "P1"}))
        Assert.Equal(2, c.AgregarAgencia(New Agencia With {.Nombre = "Centro", .CodAge = "C1"}))
        Assert.Equal(3, c.AgregarAgencia(New Agencia With {.Nombre = "Sur"}))
        ' Adds return the new id, 1 to 3. An edit of id 3 returns 0 and renames that agency.
        Assert.Equal(0, c.AgregarAgencia(New Agencia With {.id = 3, .Nombre = "Oeste"}))
        ' With True the data row is inserted; with False the existing row for agency 2 is updated,
        ' so the telephone becomes 333.
        Assert.True(c.AgregarDatosAgencia(2, New DatosAgencia With {.Telefono = "111", .Celular = "222", .Encargado = "Eva", .Correo = "c@x"}, True))
        Assert.True(c.AgregarDatosAgencia(2, New DatosAgencia With {.Telefono = "333", .Encargado = "Eva"}, False))

        Dim agencias As List(Of Agencia) = c.CargarAgencias()
        ' Agencies are listed by name: Centro (2), Norte (1), Oeste (3).
        Assert.Equal({"Centro", "Norte", "Oeste"}, agencias.Select(Function(a) a.Nombre))
        Assert.Equal({"333", "Eva"}, {agencias(0).Datos.Telefono, agencias(0).Datos.Encargado})
        ' In the list an agency with no data row gets empty strings, but CargarAgencia(1) below
        ' leaves those fields as Nothing.
        Assert.Equal("", agencias(1).Datos.Telefono)
        Assert.Contains(1, progreso)
        Assert.Contains(2, progreso)

        Dim norte As Agencia = c.CargarAgencia(1)
        Assert.Equal({"Norte", "N1", "E1", "P1"}, {norte.Nombre, norte.CodAge, norte.CodEnco, norte.CodPlu})
        Assert.Null(norte.Datos.Telefono)
        Assert.Equal("333", c.CargarAgencia(2).Datos.Telefono)
        ' An id with no row returns an agency with id 0.
        Assert.Equal(0, c.CargarAgencia(9).id)
    End Sub

    ''' <summary>
    ''' Adds Ventas (ID 1) and Stock (ID 2), with Stock sorted first by Orden_Carga.
    ''' </summary>
    Private Sub SistemasCentrales()
        c.AgregarSistema(New Sistema With {.Nombre = "Ventas", .Orden_Carga = 2})
        c.AgregarSistema(New Sistema With {.Nombre = "Stock", .Orden_Carga = 1})
    End Sub

    <Fact>
    Public Sub SistemasDeAgencia_NoSeRepiten()
        SistemasCentrales()
        Assert.Equal(1, c.AgregarSistemaAgencia(5, New DatosSistema With {.Sistema = 1, .CodigoAgencia = "A1", .CodigoEmpresa = "E1", .AgenciaDefecto = "D1"}, True))
        Assert.Equal(2, c.AgregarSistemaAgencia(5, New DatosSistema With {.Sistema = 2, .CodigoAgencia = "A2"}, True))
        ' Adding system 1 again for agency 5 returns the existing row 1 and updates its code
        ' instead of adding a duplicate.
        Assert.Equal(1, c.AgregarSistemaAgencia(5, New DatosSistema With {.Sistema = 1, .CodigoAgencia = "A9"}, True))
        Dim lista As List(Of DatosSistema) = c.CargarSistemasAgencia(New Agencia With {.id = 5})
        ' The expected order is system 2 first, then system 1 with the updated code. Agency 6 has
        ' no systems.
        Assert.Equal({2, 1}, lista.Select(Function(s) s.Sistema))
        Assert.Equal("A9", lista(1).CodigoAgencia)
        Assert.Empty(c.CargarSistemasAgencia(New Agencia With {.id = 6}))
    End Sub

    <Fact>
    Public Sub EquiposDeAgencia_YSusSistemas()
        Dim agencia As New Agencia With {.id = 5}
        Assert.Equal(1, c.AgregarEquipoAgencia(New EquipoAgencia With {.Agencia = 5, .Nombre = "PC1", .Ubicacion = "Caja"}))
        Assert.Equal(2, c.AgregarEquipoAgencia(New EquipoAgencia With {.Agencia = 5, .Nombre = "PC2"}))
        ' An equipment with ID 2 is edited in place and its ID returned, so the list still holds
        ' two equipments in ID order.
        Assert.Equal(2, c.AgregarEquipoAgencia(New EquipoAgencia With {.ID = 2, .Agencia = 5, .Nombre = "PC2", .Ubicacion = "Deposito"}))
        Dim equipos As List(Of EquipoAgencia) = c.CargarEquiposAgencia(agencia)
        Assert.Equal({"Caja", "Deposito"}, equipos.Select(Function(e) e.Ubicacion))

        Dim pc1 As EquipoAgencia = equipos(0)
        Assert.Equal(1, c.AgregarSistemaEquipoAgencia(agencia, pc1, New DatosSistema With {.Sistema = 3, .CodigoAgencia = "A", .NroCarpeta = 7}))
        Assert.Equal(2, c.AgregarSistemaEquipoAgencia(agencia, pc1, New DatosSistema With {.Sistema = 4, .CodigoEmpresa = "E"}))
        ' Equipment systems work the same way: an add returns the new row ID, and ID 1 edits that
        ' row's code and folder number.
        Assert.Equal(1, c.AgregarSistemaEquipoAgencia(agencia, pc1, New DatosSistema With {.ID = 1, .Sistema = 3, .CodigoAgencia = "B", .NroCarpeta = 8}))
        Dim sistemas As List(Of DatosSistema) = c.CargarSistemasEquipoAgencia(agencia, pc1)
        Assert.Equal({3, 4}, sistemas.Select(Function(s) s.Sistema))
        Assert.Equal({"B", "E"}, {sistemas(0).CodigoAgencia, sistemas(1).CodigoEmpresa})
        Assert.Equal(8, sistemas(0).NroCarpeta)
        ' The second equipment has no systems of its own.
        Assert.Empty(c.CargarSistemasEquipoAgencia(agencia, equipos(1)))
    End Sub

    <Fact>
    Public Sub Impresoras_SeReemplazanPorSistema()
        c.GuardarImpresoras(New List(Of ConfigImpresora) From {
            New ConfigImpresora With {.IDConfig = 3, .Empresa = "E1", .TipoImpresion = "Laser"},
            New ConfigImpresora With {.IDConfig = 3, .Empresa = "E2", .TipoImpresion = "Ticket"}})
        ' Saving IDConfig 4 leaves the rows of IDConfig 3 untouched.
        c.GuardarImpresoras(New List(Of ConfigImpresora) From {New ConfigImpresora With {.IDConfig = 4, .Empresa = "E9", .TipoImpresion = "Laser"}})
        Assert.Equal({"E1", "E2"}, c.CargarImpresoras(3).Select(Function(i) i.Empresa))
        ' Saving IDConfig 3 again replaces both of its earlier rows with the single new one.
        c.GuardarImpresoras(New List(Of ConfigImpresora) From {New ConfigImpresora With {.IDConfig = 3, .Empresa = "E3", .TipoImpresion = "Tinta"}})
        Dim impresoras As List(Of ConfigImpresora) = c.CargarImpresoras(3)
        Assert.Equal({"3", "E3", "Tinta"}, {impresoras.Single().IDConfig.ToString(), impresoras(0).Empresa, impresoras(0).TipoImpresion})
        Assert.Single(c.CargarImpresoras(4))
        ' An empty list deletes nothing.
        c.GuardarImpresoras(New List(Of ConfigImpresora))
        Assert.Single(c.CargarImpresoras(3))
    End Sub

    <Fact>
    Public Sub VersionesDelInstalador()
        ' All five values are stored and read back as unchanged text.
        c.SetInstallerVersion(New ArchivStructures.Versiones With {.MinVersion = "1.0", .VersionActual = "1.2", .InstallerVersion = "3.1",
                                                                  .WebCommanderPath = "http://x/commander", .WebInstallerPath = "http://x/setup"})
        Dim v As ArchivStructures.Versiones = c.GetInstallerVersion()
        Assert.Equal({"1.0", "1.2", "3.1", "http://x/commander", "http://x/setup"},
                     {v.MinVersion, v.VersionActual, v.InstallerVersion, v.WebCommanderPath, v.WebInstallerPath})
    End Sub

    <Fact>
    Public Sub ImportarDelCommanderViejo()
        SistemasCentrales()
        Dim vieja As New OldStructures.Sistemas With {.Indice = 40, .NombreAge = "Vieja", .CodPrinc = "V1", .CodEnco = "VE", .CodPlu = "VP", .NMaquina = "CAJA1",
            .Sistema = New List(Of OldStructures.Sistema) From {
                New OldStructures.Sistema With {.Numero = 1, .Codigo = "C1", .EPD = "E1", .APD = "A1"},
                New OldStructures.Sistema With {.Numero = 2, .Codigo = "C2"}},
            .SistemaE = New List(Of OldStructures.Sistema) From {New OldStructures.Sistema With {.Numero = 1, .Codigo = "C1", .NroSistema = 3}}}
        ' Indice 40 becomes the agency id. Each entry of Sistema becomes an agency system, and
        ' SistemaE adds an equipment named after NMaquina.
        c.ActualizarAgenciaOld(vieja)
        ' The second import finds agency 40 already there: the name is not overwritten, and an
        ' empty NMaquina adds no second equipment.
        vieja.NombreAge = "No se pisa"
        vieja.NMaquina = ""
        c.ActualizarAgenciaOld(vieja)

        Dim agencia As Agencia = c.CargarAgencia(40)
        Assert.Equal({"Vieja", "V1", "VE", "VP"}, {agencia.Nombre, agencia.CodAge, agencia.CodEnco, agencia.CodPlu})
        Assert.Equal({2, 1}, c.CargarSistemasAgencia(agencia).Select(Function(s) s.Sistema))
        Dim equipo As EquipoAgencia = c.CargarEquiposAgencia(agencia).Single()
        ' The imported equipment gets a fixed Ubicacion text.
        Assert.Equal({"CAJA1", "importado de OldCommander"}, {equipo.Nombre, equipo.Ubicacion})
        Dim deEquipo As DatosSistema = c.CargarSistemasEquipoAgencia(agencia, equipo).Single()
        ' Numero 1 becomes the system ID and NroSistema 3 becomes the folder number.
        Assert.Equal({1, 3}, {deEquipo.Sistema, deEquipo.NroCarpeta})

        Dim datos As New OldStructures.DatosAgencia With {.PID = 40, .Telefono = "111", .Numeral = "222", .Encargado = "Eva", .domicilio = "Calle 1",
                                                          .Localidad = "Rosario", .CodPostal = "2000", .Provincia = "SF", .Correo = "v@x"}
        ' Each entry is matched by PID to agency 40, and its fields are mapped to the new names,
        ' for example Numeral to Celular and CodPostal to CP.
        c.ActualizarTablaOldSistemasDatos(New List(Of OldStructures.DatosAgencia) From {datos})
        Dim leidos As DatosAgencia = c.CargarAgencia(40).Datos
        Assert.Equal({"111", "222", "Eva", "Calle 1", "Rosario", "2000", "SF", "v@x"},
                     {leidos.Telefono, leidos.Celular, leidos.Encargado, leidos.Direccion, leidos.Localidad, leidos.CP, leidos.Provincia, leidos.Correo})
        datos.Telefono = "999"
        ' Importing the same PID again updates the existing data row.
        c.ActualizarTablaOldSistemasDatos(New List(Of OldStructures.DatosAgencia) From {datos})
        Assert.Equal("999", c.CargarAgencia(40).Datos.Telefono)
    End Sub

    <Fact>
    Public Sub RelacionesEntreSistemasViejosYNuevos()
        ' A fresh base has no relations. Added relations come back in the order they were added,
        ' with all four fields.
        Assert.Empty(c.LeerRelacionesCommander())
        c.AgregarRelacionesComm(New OldStructures.RelacionesCommander With {.IDSistema = 1, .Nombre = "Ventas", .IDOldSis = 10, .NombreOld = "VENT"})
        c.AgregarRelacionesComm(New OldStructures.RelacionesCommander With {.IDSistema = 2, .Nombre = "Stock", .IDOldSis = 20, .NombreOld = "STK"})
        Dim relaciones As List(Of OldStructures.RelacionesCommander) = c.LeerRelacionesCommander()
        Assert.Equal({"Ventas", "Stock"}, relaciones.Select(Function(r) r.Nombre))
        Assert.Equal({2, 20}, {relaciones(1).IDSistema, relaciones(1).IDOldSis})
        Assert.Equal("STK", relaciones(1).NombreOld)
    End Sub

End Class
