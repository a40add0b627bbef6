Imports Estructuras.AdminStructures
Imports Estructuras.ConexStructure

'El servidor SQL es el PostgreSQL que arrancan el README y .ci/run, con la base commander
Public Class SqlServerTests
    Inherits ConBasesNuevas

    ''' <summary>
    ''' Builds connection data as if typed by hand: unencrypted, pointing at the local commander
    ''' database, with only the password varying between tests.
    ''' </summary>
    Private Function Tipeados(pass As String) As ConexionBaseDatos
        Return New ConexionBaseDatos With {.tipoConexion = TiposConexion.SqlExpress, .IP = " 127.0.0.1", .Puerto = 5432,
                                           .NombreBase = "commander", .Usuario = "commander", .Pass = pass, .Encriptada = False}
    End Function

    <Fact>
    Public Sub DatosTipeados_SeGuardanLocalmenteYConectan()
        Dim configuracion As New Conexion
        ' The data is tested before it is saved, so the later steps start from data known to
        ' connect.
        configuracion.SetConexionBD = Tipeados("commander")
        Assert.True(configuracion.TestConexion(configuracion.LeerDatosConexion))
        Dim local As New ConexionLocal
        local.GuardarConexionBaseDatos(configuracion.LeerDatosConexion)

        ' A fresh Conexion fed only from what ConexionLocal loaded checks that the saved data
        ' alone is enough to connect.
        Dim c As New Conexion
        c.SetConexionBD = local.CargarConexionBaseDatos()
        Assert.True(c.Conectar())
        Assert.Equal("Conectado a SQL Server", c.GetTipoConexionString)
        ' A GUID in "N" format gives a new user name on every run, so reruns against the same
        ' database never collide.
        Dim nombre As String = "u" & Guid.NewGuid().ToString("N")
        Assert.True(c.GuardarNuevoUsuario(New DatosUsuario With {.Nombre = "Ana", .habilitado = 1, .datosLogon = New DatosLogin With {.usr = nombre, .pass = "x"}}))
        ' Same login name with another password must be refused as a duplicate.
        Assert.False(c.GuardarNuevoUsuario(New DatosUsuario With {.Nombre = "Otra", .datosLogon = New DatosLogin With {.usr = nombre, .pass = "y"}}))
        Dim entro As DatosUsuario = c.Login(New DatosLogin With {.usr = nombre, .pass = "x"})
        Assert.Equal("Ana", entro.Nombre)
        ' NuevoID yields the next free id, so minus one is the row just inserted.
        Assert.Equal(c.NuevoID("usuarios") - 1, entro.id)
    End Sub

    <Fact>
    Public Sub ClaveIncorrecta_FallaConElMotivoDelServidorYVaAlLog()
        Dim c As New Conexion
        ' Logging is set up before Conectar so the failure reaches ArchivoLog.
        c.SetLoggingPath()
        c.SetConexionBD = Tipeados("clavemala")
        Assert.False(c.Conectar())
        Assert.Equal(1, c.GetErrNumber)
        Assert.Contains("password authentication failed", c.GetErrorDetail)
        Dim log As String = File.ReadAllText(ArchivoLog)
        Assert.Contains("password authentication failed", log)
        ' The logged connection string keeps its keys but masks every value, so neither the
        ' password nor the address appears.
        Assert.Contains("data source=(Datos Privados); initial catalog=(Datos Privados); user id=(Datos Privados); password=(Datos Privados)", log)
        Assert.DoesNotContain("clavemala", log)
        Assert.DoesNotContain("127.0.0.1", log)
    End Sub

End Class
