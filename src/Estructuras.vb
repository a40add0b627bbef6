Namespace Global.Estructuras

    Public Class ConexStructure

        ''' <summary>
        ''' Acces is 0, so a ConexionBaseDatos left at its default values means the Access
        ''' connection. The tests rely on this when no connection data was ever saved.
        ''' </summary>
        Public Enum TiposConexion
            Acces = 0
            SqlExpress = 1
        End Enum

        ''' <summary>
        ''' When Encriptada is True for a SqlExpress record, IP, NombreBase, Usuario and Pass hold
        ''' cipher text. For an Acces record the tests show that only the flag changes.
        ''' </summary>
        Public Structure ConexionBaseDatos
            Dim tipoConexion As TiposConexion
            Dim IP As String
            Dim Puerto As Integer
            Dim NombreBase As String
            Dim Usuario As String
            Dim Pass As String
            Dim ConexEncrip As Boolean
            Dim Encriptada As Boolean
            ''' <summary>
            ''' The tests show that Activa, Encriptada and ConexEncrip come back True after a save
            ''' and load through ConexionLocal.
            ''' </summary>
            Dim Activa As Boolean
        End Structure

        Public Structure PaginaWeb
            Dim ID As Integer
            Dim Nombre As String
            Dim Web As String
        End Structure

        Public Structure PaginaDescarga
            Dim ID As Integer
            Dim Nombre As String
            ''' <summary>
            ''' Web is a number here, unlike PaginaWeb.Web, which holds the address text.
            ''' </summary>
            Dim Web As Integer
            Dim FolioDescarga As String
        End Structure

        Public Structure PathSistema
            Dim ID As Integer
            Dim Tipo As Integer
            ''' <summary>
            ''' In the tests Nombre holds the folder path, and Tipo matches a TipoSistema ID.
            ''' </summary>
            Dim Nombre As String
            Dim ArchivoExe As String
            Dim ArchivoIni As String
        End Structure

        Public Structure TipoSistema
            Dim ID As Integer
            Dim Nombre As String
            Dim IdIni As Integer
        End Structure

        Public Structure ODBCConexion
            Dim ID As Integer
            Dim Nombre As String
            Dim BASEDefecto As String
            Dim IPDns As String
            Dim Puerto As Integer
            Dim Usuario As String
            ''' <summary>
            ''' ping and Habilitada are stored as integers. The tests use them as 0 or 1 flags, and
            ''' an edit that leaves them unset saves 0.
            ''' </summary>
            Dim ping As Integer
            Dim Habilitada As Integer
        End Structure

    End Class

    Public Class AdminStructures

        'Los permisos se guardan como numero en la tabla permisos
        Public Enum Permiso
            ''' <summary>
            ''' Ninguno is the only named value. Other permissions are made with CType from their
            ''' stored numbers, such as CType(3, Permiso).
            ''' </summary>
            Ninguno = 0
        End Enum

        Public Structure DatosLogin
            Dim usr As String
            Dim pass As String
            ''' <summary>
            ''' The tests show that ResetPass = 1 makes GuardarNuevoUsuario change only the password
            ''' and leave the other user fields as stored.
            ''' </summary>
            Dim ResetPass As Integer
        End Structure

        Public Structure DatosUsuario
            ''' <summary>
            ''' Login returns negative ids (-1, -2, -3) for its failure cases, so only a positive id
            ''' means a stored user.
            ''' </summary>
            Dim id As Integer
            Dim Nombre As String
            Dim Apellido As String
            Dim Sector As Integer
            Dim nivel As Integer
            ''' <summary>
            ''' Users with habilitado 0 cannot log in. When no enabled user exists, Login returns
            ''' -2.
            ''' </summary>
            Dim habilitado As Integer
            Dim datosLogon As DatosLogin
        End Structure

        Public Structure Sector
            Dim id As Integer
            Dim Nombre As String
            Dim habilitado As Integer
        End Structure

        Public Structure nivel
            Dim id As Integer
            Dim nombre As String
            Dim Tipousuario As Integer
            Dim habilitado As Integer
            ''' <summary>
            ''' The tests expect the loaded permissions in ascending numeric order, whatever order
            ''' they were saved in.
            ''' </summary>
            Dim permisos As List(Of Permiso)
        End Structure

    End Class

    Public Class AgenStructures

        ''' <summary>
        ''' The channels are Integer, not Byte, so nothing here keeps them within 0 to 255.
        ''' </summary>
        Public Structure ColorARGB
            Dim A As Integer
            Dim R As Integer
            Dim G As Integer
            Dim B As Integer
        End Structure

        Public Structure DatosAgencia
            Dim Telefono As String
            Dim Celular As String
            Dim Encargado As String
            Dim Direccion As String
            Dim Localidad As String
            Dim CP As String
            Dim Provincia As String
            Dim Correo As String
        End Structure

        Public Structure DatosSistema
            Dim ID As Integer
            ''' <summary>
            ''' Sistema holds the ID of a central Sistema row. ID is the row's own number, and the
            ''' tests show it is reused when the same system is added again for the same agency.
            ''' </summary>
            Dim Sistema As Integer
            Dim CodigoAgencia As String
            Dim CodigoEmpresa As String
            Dim AgenciaDefecto As String
            Dim NroCarpeta As Integer
        End Structure

        Public Structure Sistema
            Dim ID As Integer
            Dim Nombre As String
            Dim EmpresaPath As String
            Dim ColorBoton As ColorARGB
            Dim CBODBC1 As Integer
            Dim CBODBC2 As Integer
            Dim TipoSistema As Integer
            Dim WebDescarga As Integer
            Dim PathSistema As String
            Dim Habilitado As Integer
            ''' <summary>
            ''' CargarSistemas sorts by Orden_Carga in the tests, so a lower value is listed first.
            ''' </summary>
            Dim Orden_Carga As Integer
            Dim DatosSistema As DatosSistema
        End Structure

        Public Structure EquipoAgencia
            Dim ID As Integer
            ''' <summary>
            ''' Holds the ID of the agency the equipment belongs to.
            ''' </summary>
            Dim Agencia As Integer
            Dim Nombre As String
            Dim Ubicacion As String
            Dim sistemas As List(Of Sistema)
        End Structure

        Public Structure Agencia
            ''' <summary>
            ''' Program uses id -1 to mean no agency. Loads that find no row, or that fail, return
            ''' 0.
            ''' </summary>
            Dim id As Integer
            Dim Nombre As String
            Dim CodAge As String
            Dim CodEnco As String
            Dim CodPlu As String
            Dim Datos As DatosAgencia
            ''' <summary>
            ''' A single equipment, not a list: the local copy keeps one equipment per agency.
            ''' </summary>
            Dim Equipo As EquipoAgencia
            Dim sistemas As List(Of Sistema)
        End Structure

        Public Structure ConfigImpresora
            ''' <summary>
            ''' GuardarImpresoras replaces all rows that share an IDConfig that appears in the list
            ''' it is given.
            ''' </summary>
            Dim IDConfig As Integer
            Dim Empresa As String
            Dim TipoImpresion As String
        End Structure

    End Class

    Public Class ArchivStructures

        Public Structure Versiones
            ''' <summary>
            ''' These are kept as plain text and are not parsed or compared as versions.
            ''' </summary>
            Dim MinVersion As String
            Dim VersionActual As String
            Dim InstallerVersion As String
            Dim WebCommanderPath As String
            Dim WebInstallerPath As String
        End Structure

    End Class

    ''' <summary>
    ''' Input records for ActualizarAgenciaOld, ActualizarTablaOldSistemasDatos and
    ''' AgregarRelacionesComm.
    ''' </summary>
    Public Class OldStructures

        Public Structure Sistema
            ''' <summary>
            ''' The tests show that Numero becomes DatosSistema.Sistema and NroSistema becomes
            ''' NroCarpeta in the equipment's systems.
            ''' </summary>
            Dim Numero As Integer
            Dim NroSistema As Integer
            Dim Codigo As String
            Dim EPD As String
            Dim APD As String
        End Structure

        Public Structure Sistemas
            ''' <summary>
            ''' Indice becomes the agency id. Sistema fills the agency's systems, and SistemaE fills
            ''' the systems of the equipment named by NMaquina.
            ''' </summary>
            Dim Indice As Integer
            Dim NombreAge As String
            Dim CodPrinc As String
            Dim CodEnco As String
            Dim CodPlu As String
            Dim NMaquina As String
            Dim Sistema As List(Of OldStructures.Sistema)
            Dim SistemaE As List(Of OldStructures.Sistema)
        End Structure

        Public Structure DatosAgencia
            ''' <summary>
            ''' PID picks the agency by id. Numeral goes to Celular, domicilio to Direccion and
            ''' CodPostal to CP.
            ''' </summary>
            Dim PID As Integer
            Dim Telefono As String
            Dim Numeral As String
            Dim Encargado As String
            Dim domicilio As String
            Dim Localidad As String
            Dim CodPostal As String
            Dim Provincia As String
            Dim Correo As String
        End Structure

        Public Structure RelacionesCommander
            Dim IDSistema As Integer
            Dim Nombre As String
            Dim IDOldSis As Integer
            Dim NombreOld As String
        End Structure

    End Class

End Namespace
