Imports Estructuras.AgenStructures
Imports Estructuras.ConexStructure

''' <summary>
''' Each test gets a new instance, so the handler list starts empty. The base constructor first
''' copies fresh database files, and parallel test runs are turned off because the tests share those
''' files.
''' </summary>
Public Class ConexionLocalTests
    Inherits ConBasesNuevas

    Private ReadOnly local As New ConexionLocal
    Private ReadOnly mensajes As New List(Of String)

    Public Sub New()
        ' Records every CantObjetoGuardado message so the tests can check how many reload steps
        ' ran and in what order.
        AddHandler local.CantObjetoGuardado, Sub(objeto) mensajes.Add(objeto)
    End Sub

    ''' <summary>
    ''' Builds a fully filled agency whose codes come from the id; for example, id 7 gives A7, E7
    ''' and P7. It has two agency systems, 10 and 20, and one equipment system.
    ''' </summary>
    Private Function AgenciaCentral(id As Integer, nombre As String) As Agencia
        Dim agencia As New Agencia With {.id = id, .Nombre = nombre, .CodAge = "A" & id, .CodEnco = "E" & id, .CodPlu = "P" & id,
            .Datos = New DatosAgencia With {.Telefono = "111", .Celular = "222", .Encargado = "Eva", .Direccion = "Calle 1",
                                           .Localidad = "Rosario", .CP = "2000", .Provincia = "SF", .Correo = "a@x"},
            .Equipo = New EquipoAgencia With {.ID = 3, .Agencia = id, .Nombre = "CAJA", .Ubicacion = "Frente", .sistemas = New List(Of Sistema)},
            .sistemas = New List(Of Sistema)}
        agencia.sistemas.Add(New Sistema With {.DatosSistema = New DatosSistema With {.ID = 1, .Sistema = 10, .CodigoAgencia = "CA", .CodigoEmpresa = "CE", .AgenciaDefecto = "CD"}})
        ' Only ID and Sistema are set here, so the reload must handle agency systems whose text
        ' fields are Nothing.
        agencia.sistemas.Add(New Sistema With {.DatosSistema = New DatosSistema With {.ID = 2, .Sistema = 20}})
        ' Uses the same central system 10 as the first agency system, but with a different row ID
        ' and a folder number, so agency rows and equipment rows can be told apart.
        agencia.Equipo.sistemas.Add(New Sistema With {.DatosSistema = New DatosSistema With {.ID = 5, .Sistema = 10, .CodigoAgencia = "EA", .NroCarpeta = 4}})
        Return agencia
    End Function

    ''' <summary>
    ''' Passes exactly one row of each catalog and two systems. Ventas has Orden_Carga 2 and Stock
    ''' has 1, so the tests can check that loading sorts them.
    ''' </summary>
    Private Sub Recargar(agencia As Agencia)
        Dim ventas As New Sistema With {.ID = 10, .Nombre = "Ventas", .EmpresaPath = "C:\emp", .CBODBC1 = 1, .CBODBC2 = 2, .TipoSistema = 3,
                                        .WebDescarga = 4, .PathSistema = "C:\ventas", .Habilitado = 1, .Orden_Carga = 2}
        ' ColorBoton is a structure field of a local variable, so its channels can be set one by
        ' one. R and G stay 0.
        ventas.ColorBoton.A = 255
        ventas.ColorBoton.B = 9
        local.Recargar_a_Tablas(agencia,
            New List(Of ODBCConexion) From {New ODBCConexion With {.ID = 1, .Nombre = "Base", .BASEDefecto = "b", .IPDns = "srv", .Puerto = 1433, .Usuario = "u", .ping = 1, .Habilitada = 1}},
            New List(Of Sistema) From {ventas, New Sistema With {.ID = 20, .Nombre = "Stock", .ColorBoton = New ColorARGB With {.A = 1, .R = 2, .G = 3, .B = 4}, .Orden_Carga = 1}},
            New List(Of PaginaWeb) From {New PaginaWeb With {.ID = 1, .Nombre = "Inicio", .Web = "http://inicio"}},
            New List(Of PaginaDescarga) From {New PaginaDescarga With {.ID = 1, .Nombre = "Ventas", .Web = 1, .FolioDescarga = "/v"}},
            New List(Of PathSistema) From {New PathSistema With {.ID = 1, .Tipo = 3, .Nombre = "C:\ventas", .ArchivoExe = "v.exe", .ArchivoIni = "v.ini"}},
            New List(Of TipoSistema) From {New TipoSistema With {.ID = 3, .Nombre = "Gestion", .IdIni = 7}})
    End Sub

    <Fact>
    Public Sub Recargar_GuardaTodoYSeLeeDeVuelta()
        Recargar(AgenciaCentral(7, "Centro"))
        ' Twelve messages: one for deleting the old data and one for each of the eleven save
        ' steps.
        Assert.Equal(12, mensajes.Count)
        Assert.Equal("Borrando datos antiguos", mensajes(0))
        Assert.Equal("Guardando Agencia (1/11)", mensajes(1))
        ' The last step's text has no parentheses, and the test matches it exactly.
        Assert.Equal("Guardando listado de tipos de sistema 11/11", mensajes(11))

        Dim agencia As Agencia = local.CargarAgencia()
        Assert.Equal({"Centro", "A7", "E7", "P7"}, {agencia.Nombre, agencia.CodAge, agencia.CodEnco, agencia.CodPlu})
        Assert.Equal({"111", "222", "Eva", "Calle 1", "Rosario", "2000", "SF", "a@x"}, {agencia.Datos.Telefono, agencia.Datos.Celular,
                     agencia.Datos.Encargado, agencia.Datos.Direccion, agencia.Datos.Localidad, agencia.Datos.CP, agencia.Datos.Provincia, agencia.Datos.Correo})
        Dim sistemasAgencia As List(Of DatosSistema) = local.CargarSistemasAgencia(agencia)
        ' Agency systems come back in the order they were saved: 10, then 20.
        Assert.Equal({10, 20}, sistemasAgencia.Select(Function(s) s.Sistema))
        Assert.Equal({"CA", "CE", "CD"}, {sistemasAgencia(0).CodigoAgencia, sistemasAgencia(0).CodigoEmpresa, sistemasAgencia(0).AgenciaDefecto})
        Dim equipo As EquipoAgencia = local.CargarEquipoAgencia(agencia)
        ' The numbers are turned into strings so that all four values fit in one array.
        Assert.Equal({"3", "7", "CAJA", "Frente"}, {equipo.ID.ToString(), equipo.Agencia.ToString(), equipo.Nombre, equipo.Ubicacion})
        Dim deEquipo As DatosSistema = local.CargarSistemasEquipoAgencia(agencia, equipo).Single()
        Assert.Equal({5, 10, 4}, {deEquipo.ID, deEquipo.Sistema, deEquipo.NroCarpeta})

        Dim sistemas As List(Of Sistema) = local.CargarSistemas()
        ' Sorted by Orden_Carga, so Stock (1) comes before Ventas (2), and Ventas is at index 1
        ' below.
        Assert.Equal({"Stock", "Ventas"}, sistemas.Select(Function(s) s.Nombre))
        Dim ventas As Sistema = sistemas(1)
        ' Checks the color round trip, including the zero R and G channels.
        Assert.Equal({255, 0, 0, 9}, {ventas.ColorBoton.A, ventas.ColorBoton.R, ventas.ColorBoton.G, ventas.ColorBoton.B})
        Assert.Equal({1, 2, 3, 4, 1, 2}, {ventas.CBODBC1, ventas.CBODBC2, ventas.TipoSistema, ventas.WebDescarga, ventas.Habilitado, ventas.Orden_Carga})
        Assert.Equal({"C:\emp", "C:\ventas"}, {ventas.EmpresaPath, ventas.PathSistema})

        ' Single fails unless exactly one ODBC row was stored.
        Dim odbc As ODBCConexion = local.CargarODBCs().Single()
        Assert.Equal({"Base", "b", "srv", "u"}, {odbc.Nombre, odbc.BASEDefecto, odbc.IPDns, odbc.Usuario})
        Assert.Equal({1433, 1, 1}, {odbc.Puerto, odbc.ping, odbc.Habilitada})
        Assert.Equal("http://inicio", local.CargarPaginasWeb().Single().Web)
        Dim descarga As PaginaDescarga = local.CargarPaginasDescarga().Single()
        Assert.Equal({"Ventas", "1", "/v"}, {descarga.Nombre, descarga.Web.ToString(), descarga.FolioDescarga})
        Dim ruta As PathSistema = local.CargarPaths().Single()
        Assert.Equal({"C:\ventas", "v.exe", "v.ini"}, {ruta.Nombre, ruta.ArchivoExe, ruta.ArchivoIni})
        Dim tipo As TipoSistema = local.CargarTiposSistema().Single()
        Assert.Equal({"Gestion", "7"}, {tipo.Nombre, tipo.IdIni.ToString()})
    End Sub

    <Fact>
    Public Sub Recargar_ConAgenciaMenosUno_DejaLasTablasVacias()
        ' A first full reload makes sure there is data for the -1 reload to remove.
        Recargar(AgenciaCentral(7, "Centro"))
        mensajes.Clear()
        Recargar(New Agencia With {.id = -1})
        ' With id -1 only the deletion step runs; none of the eleven save steps report.
        Assert.Equal({"Borrando datos antiguos"}, mensajes)
        ' With no agency row, CargarAgencia returns id 0 rather than throwing.
        Assert.Equal(0, local.CargarAgencia().id)
        Assert.Empty(local.CargarSistemas())
        ' The catalogs passed to Recargar are not saved either, so every table is empty, not just
        ' the agency tables.
        Assert.Empty(local.CargarODBCs())
        Assert.Empty(local.CargarPaginasWeb())
        Assert.Empty(local.CargarPaginasDescarga())
        Assert.Empty(local.CargarPaths())
        Assert.Empty(local.CargarTiposSistema())
    End Sub

    <Fact>
    Public Sub GuardarDatosInternos_SoloReemplazaLaAgencia()
        Recargar(AgenciaCentral(7, "Centro"))
        Dim otra As Agencia = AgenciaCentral(8, "Norte")
        ' Removing system 10 checks that the old agency systems are deleted, not merged with the
        ' new ones.
        otra.sistemas.RemoveAt(0)
        local.Guardar_Datos_Internos(otra)
        Dim agencia As Agencia = local.CargarAgencia()
        Assert.Equal("Norte", agencia.Nombre)
        Assert.Equal({20}, local.CargarSistemasAgencia(agencia).Select(Function(s) s.Sistema))
        Dim equipo As EquipoAgencia = local.CargarEquipoAgencia(agencia)
        Assert.Equal("CAJA", equipo.Nombre)
        Assert.Single(local.CargarSistemasEquipoAgencia(agencia, equipo))
        Assert.Equal(2, local.CargarSistemas().Count)
        Assert.Single(local.CargarTiposSistema())
        ' The connection data was never saved, so it still loads as 0 (Acces).
        Assert.Equal(0, local.CargarConexionBaseDatos().tipoConexion)
    End Sub

    <Fact>
    Public Sub ConexionDeLaBaseCentral_SeGuardaYCargaEncriptada()
        Dim central As New Conexion
        central.SetConexionBD = New ConexionBaseDatos With {.tipoConexion = TiposConexion.SqlExpress, .IP = "servidor", .Puerto = 1500,
                                                          .NombreBase = "commander", .Usuario = "sa", .Pass = "clave", .ConexEncrip = True}
        Dim guardados As ConexionBaseDatos = central.LeerDatosConexion
        local.GuardarConexionBaseDatos(guardados)

        Dim cargados As ConexionBaseDatos = local.CargarConexionBaseDatos()
        Assert.Equal(TiposConexion.SqlExpress, cargados.tipoConexion)
        ' Compares the encrypted values. The loaded cipher text must equal the saved one, so
        ' ConexionLocal stores it without changing it.
        Assert.Equal({guardados.IP, guardados.NombreBase, guardados.Usuario, guardados.Pass}, {cargados.IP, cargados.NombreBase, cargados.Usuario, cargados.Pass})
        Assert.Equal(1500, cargados.Puerto)
        Assert.True(cargados.ConexEncrip)
        Assert.True(cargados.Encriptada)
        Assert.True(cargados.Activa)

        Dim otra As New Conexion
        otra.SetConexionBD = cargados
        ' Passing an already encrypted record to SetConexionBD keeps Pass unchanged, so it is not
        ' encrypted a second time, and DesencriptarDatos still recovers the plain password.
        Assert.Equal(guardados.Pass, otra.LeerDatosConexion.Pass)
        Assert.Equal("clave", otra.DesencriptarDatos(otra.LeerDatosConexion).Pass)
    End Sub

    <Fact>
    Public Sub Impresoras_DeUnSistemaYPorDefecto()
        local.GuardarImpresoras(New List(Of ConfigImpresora) From {
            New ConfigImpresora With {.IDConfig = 3, .Empresa = "E1", .TipoImpresion = "Laser"},
            New ConfigImpresora With {.IDConfig = 3, .Empresa = "E2", .TipoImpresion = "Ticket"}})
        local.GuardarImpresoras(New List(Of ConfigImpresora) From {New ConfigImpresora With {.IDConfig = 3, .Empresa = "E3", .TipoImpresion = "Tinta"}})
        Dim impresora As ConfigImpresora = local.CargarImpresoras(3).Single()
        Assert.Equal({"3", "E3", "Tinta"}, {impresora.IDConfig.ToString(), impresora.Empresa, impresora.TipoImpresion})
        Assert.Empty(local.CargarImpresoras(4))

        ' With no default printer saved, CargarImpresora returns an empty string; each later save
        ' overwrites the earlier one.
        Assert.Equal("", local.CargarImpresora())
        local.GuardarImpresora("HP")
        local.GuardarImpresora("Epson")
        Assert.Equal("Epson", local.CargarImpresora())

        ' Saving an empty list changes nothing. The reload afterwards must keep both the printer
        ' rows and the default printer.
        local.GuardarImpresoras(New List(Of ConfigImpresora))
        local.GuardarImpresoras(New List(Of ConfigImpresora) From {New ConfigImpresora With {.IDConfig = 10, .Empresa = "E4", .TipoImpresion = "Laser"}})
        Recargar(AgenciaCentral(7, "Centro"))
        Assert.Equal("E4", local.CargarImpresoras(10).Single().Empresa)
        Assert.Equal("Epson", local.CargarImpresora())
    End Sub

    <Fact>
    Public Sub TipoSistemaYNuevoID()
        ' NuevoID returns the largest ID plus one, or 1 for an empty table. After inserting ID 4
        ' it gives 5.
        Assert.Equal(1, local.NuevoID("TiposSistema"))
        ' A name with an apostrophe must round trip, so text values have to be quoted safely in
        ' the SQL. AgregarTipoSistema keeps the given ID 4 and returns it.
        Assert.Equal(4, local.AgregarTipoSistema(New TipoSistema With {.ID = 4, .Nombre = "O'Brien", .IdIni = 2}))
        Assert.Equal(5, local.NuevoID("TiposSistema"))
        Assert.Equal("O'Brien", local.CargarTiposSistema().Single().Nombre)
        ' Twenty calls must leave fewer than five extra open files, so each call has to close its
        ' database connection.
        Assert.True(ArchivosQueQuedanAbiertos(Sub() local.NuevoID("TiposSistema")) < 5)
    End Sub

    <Fact>
    Public Sub ForzarError_HaceFallarCadaLlamada()
        Recargar(AgenciaCentral(7, "Centro"))
        local.ForzarError()
        Assert.Equal(-1, local.NuevoID("TiposSistema"))
        Assert.Equal(-1, local.AgregarTipoSistema(New TipoSistema With {.ID = 9}))
        Assert.Equal(0, local.CargarAgencia().id)
        Assert.Empty(local.CargarSistemas())
        Assert.Equal("", local.CargarImpresora())
        Assert.Equal(0, local.CargarConexionBaseDatos().Puerto)
    End Sub

    <Fact>
    Public Sub FalloDeConexion_VaAlLogConLosDatosPrivadosOcultos()
        local.SetLoggingPath()
        File.Delete(Path.Combine(Application.StartupPath, "configs/pcdata.data"))
        ' A failed load returns an empty list instead of throwing.
        Assert.Empty(local.CargarImpresoras(1))
        Dim log As String = File.ReadAllText(ArchivoLog)
        Assert.Contains("Conexion_local", log)
        Assert.Contains("data source =(Datos Privados); jet oledb:database password=(Datos Privados)", log)
        Assert.DoesNotContain("pcdata", log)
        Assert.DoesNotContain("<password>", log)
    End Sub

End Class
