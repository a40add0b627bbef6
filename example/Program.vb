' Hace la parte del programa anfitrion: une ConexionLocal y Conexion como lo hacen sus formularios.
' Uso: Example usuario clave [servidor puerto base usuarioBD claveBD]
' Con los datos del servidor SQL, los prueba y los guarda como lo hace la pantalla de configuracion.
Module Program

    ''' <summary>
    ''' Needs at least two arguments, because args(0) and args(1) are read as the login user and
    ''' password further down. With seven or more, args(2) to args(6) also give the SQL server's
    ''' address, port, database, user and password.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim local As New Commander.ConexionLocal
        Dim conexion As New Commander.Conexion
        ' Both objects get their logging path before any other call. The tests call SetLoggingPath
        ' before checking that a failure reached the log file.
        local.SetLoggingPath()
        conexion.SetLoggingPath()

        ' Fewer than seven arguments skip this step, so the program connects with whatever
        ' connection data was saved locally before.
        If args.Length >= 7 Then
            ' Puerto is an Integer field, so args(3) is converted implicitly and a non-numeric
            ' port throws here. The tests show that SetConexionBD stores an encrypted form, with
            ' Encriptada set and Pass changed.
            conexion.SetConexionBD = New ConexStructure.ConexionBaseDatos With {.tipoConexion = ConexStructure.TiposConexion.SqlExpress,
                .IP = args(2), .Puerto = args(3), .NombreBase = args(4), .Usuario = args(5), .Pass = args(6)}
            ' The encrypted record from LeerDatosConexion is both tested and saved. The local save
            ' happens only if the test connection succeeds, so a bad server leaves the earlier
            ' saved data in place.
            If conexion.TestConexion(conexion.LeerDatosConexion) Then local.GuardarConexionBaseDatos(conexion.LeerDatosConexion)
        End If
        ' The tests show that a fresh local file returns tipoConexion 0 (Acces), and Conectar then
        ' opens the local Access file.
        conexion.SetConexionBD = local.CargarConexionBaseDatos()
        If conexion.Conectar() Then
            Console.WriteLine(conexion.GetTipoConexionString)
        Else
            Console.WriteLine(conexion.GetErrorDetail)
        End If

        Dim login As New AdminStructures.DatosLogin With {.usr = args(0), .pass = args(1)}
        Dim usuario As AdminStructures.DatosUsuario = conexion.Login(login)
        ' Login signals failures with negative ids: -3 when the connection failed, -2 when no
        ' enabled user exists, -1 for a wrong user or password. Any other value is the user's id.
        Select Case usuario.id
            Case -3 : Console.WriteLine("Login: sin conexion")
            Case -2 : Console.WriteLine("Login: no hay usuarios habilitados")
            Case -1 : Console.WriteLine("Login: usuario o clave incorrectos")
            Case Else : Console.WriteLine("Login: " & usuario.Nombre & " " & usuario.Apellido & " (id " & usuario.id & ")")
        End Select

        Dim sistemas As List(Of AgenStructures.Sistema) = conexion.CargarSistemas()
        For Each sistema As AgenStructures.Sistema In sistemas
            Console.WriteLine("Sistema " & sistema.ID & ": " & sistema.Nombre)
        Next

        'La agencia de este equipo, con sus sistemas, su equipo y los sistemas del equipo
        Dim agencia As New AgenStructures.Agencia With {.id = -1}
        Dim agencias As List(Of AgenStructures.Agencia) = conexion.CargarAgencias()
        ' With no agencies, agencia keeps id -1. The tests show that Recargar_a_Tablas then only
        ' deletes the old local data.
        If agencias.Count > 0 Then
            ' Takes the first agency in the order CargarAgencias returns it; the tests expect that
            ' order to be by name.
            agencia = conexion.CargarAgencia(agencias(0).id)
            For Each datos As AgenStructures.DatosSistema In conexion.CargarSistemasAgencia(agencia)
                agencia.sistemas.Add(New AgenStructures.Sistema With {.DatosSistema = datos})
            Next
            ' Each equipment overwrites agencia.Equipo, so only the last one returned stays in the
            ' agency.
            For Each equipo As AgenStructures.EquipoAgencia In conexion.CargarEquiposAgencia(agencia)
                agencia.Equipo = equipo
                ' This assignment works because agencia is a local variable. A structure returned
                ' by a property could not be changed through its fields like this.
                agencia.Equipo.sistemas = New List(Of AgenStructures.Sistema)
                For Each datos As AgenStructures.DatosSistema In conexion.CargarSistemasEquipoAgencia(agencia, equipo)
                    agencia.Equipo.sistemas.Add(New AgenStructures.Sistema With {.DatosSistema = datos})
                Next
            Next
        End If

        ' The tests show 12 progress messages for a full reload: one for deleting the old data,
        ' then eleven numbered steps.
        AddHandler local.CantObjetoGuardado, Sub(objeto) Console.WriteLine(objeto)
        ' Replaces the local tables with the central data loaded above, so a later run can work
        ' from the local copy.
        local.Recargar_a_Tablas(agencia, conexion.CargarODBCs(), sistemas, conexion.CargarPaginasWeb(),
                                conexion.CargarPaginasDescarga(), conexion.CargarPaths(), conexion.CargarTiposSistema())

        Dim copia As AgenStructures.Agencia = local.CargarAgencia()
        Console.WriteLine("Agencia local: " & copia.id & " " & copia.Nombre & ", equipo " & local.CargarEquipoAgencia(copia).Nombre)
    End Sub

End Module
