' Stores and loads the program's local configuration through ADO, in a password-protected database
' file under the configs folder. The data covers the agency, its equipment, systems, ODBC entries,
' web and download pages, paths, system types, printers and the central connection settings. Each
' database operation calls conectar just before its SQL runs, and conectar replaces the shared
' Conexion and objrs fields every time. Readers walk objrs into lists of structures, and writers
' build INSERT or UPDATE text with values concatenated in, passing text values through SqlTexto.
' Recargar_a_Tablas and Guardar_Datos_Internos wipe tables first and then re-insert whole object
' graphs, reporting progress through the CantObjetoGuardado event.
Imports System.IO
Imports Loggin_Info.LoggingInfo
Imports Estructuras.AgenStructures
Public Class ConexionLocal

    Private conexionTipo As Integer = 0

    ''' <summary>
    ''' Field initializers run in declaration order, so BasePath must stay above ConexionString,
    ''' which embeds this path once when the instance is created. The file is always looked for in
    ''' the configs folder under the startup folder.
    ''' </summary>
    Private BasePath As String = Application.StartupPath & "\configs\pcdata.data"
    ''' <summary>
    ''' Receives the connection errors written by conectar. SetLoggingPath chooses its folder, and
    ''' until that runs the logger keeps whatever path it starts with.
    ''' </summary>
    Private Logging As New LoggingInfo
    ''' <summary>
    ''' Built once per instance and reused by every conectar call. When opening fails, this text is
    ''' split by ReturnConexionParts and masked by ArmarConexionStringPrivada before it reaches the
    ''' log.
    ''' </summary>
    Private ConexionString As String = "Provider = Microsoft.ACE.OLEDB.12.0;data source = " & BasePath & ";Jet OLEDB:Database Password='<password>';"
    ''' <summary>
    ''' Replaced by conectar on each call, together with objrs below. Every SQL statement in this
    ''' class runs on this connection and is opened on that recordset.
    ''' </summary>
    Private Conexion As ADODB.Connection
    Private objrs As New ADODB.Recordset
    ''' <summary>
    ''' Holds the SQL text for some writers and for the table wipes. Other methods build their
    ''' statement in a local variable instead.
    ''' </summary>
    Private strsql As String
    ''' <summary>
    ''' Overwritten with the reason each time conectar fails, including the forced error. A
    ''' successful connection leaves the previous text in place.
    ''' </summary>
    Private ErrDefinicion As String
    ''' <summary>
    ''' Raised only by Recargar_a_Tablas: once before the wipe and once before each of its eleven
    ''' save stages, each time with a progress text.
    ''' </summary>
    Public Event CantObjetoGuardado(ByVal Objeto As String)
    Private conexData As New ConexStructure.ConexionBaseDatos
    ''' <summary>
    ''' Set by ForzarError. Nothing in this class clears it, so once it is True every later conectar
    ''' returns False for the life of the instance.
    ''' </summary>
    Private _ErrorForzado As Boolean = False
    ''' <summary>
    ''' Module name attached to the log entry that conectar writes when a connection fails.
    ''' </summary>
    Private NombreModulo As String = "Conexion_local"

    ''' <summary>
    ''' Sends the log to a logs folder under the startup folder, and to the startup folder itself
    ''' when that folder cannot be made. Call it before the first database call if connection errors
    ''' are to land in the logs folder.
    ''' </summary>
    Public Sub SetLoggingPath()
        Try
            ' MkDir raises when the folder already exists or cannot be created. Both cases are
            ' ignored here, and the Directory.Exists check below decides which folder the logger
            ' gets.
            MkDir(Application.StartupPath & "\logs")
        Catch ex As Exception

        End Try
        If Directory.Exists(Application.StartupPath & "\logs") Then
            Logging.PathArchivo = Application.StartupPath & "\logs"
        Else
            Logging.PathArchivo = Application.StartupPath
        End If
    End Sub

#Region "Funciones Privadas de formateo de datos"

    ''' <summary>
    ''' Ver si devuelve un campo en los resultados que es privado, lo reemplaza con Datos Privados
    ''' </summary>
    Private Function ArmarConexionStringPrivada(ByVal datos As List(Of ConexionStringParts)) As String
        ' Rebuilds a connection string from its parsed parts, replacing the value of user id,
        ' password, database password, data source and initial catalog with a fixed label.
        ' Example: the parts ("user id","u1") and ("timeout","30") become "user id=(Datos
        ' Privados); timeout=30; ".
        Dim final As String = ""

        For Each Item In datos
            Dim verificado As Integer = 0
            ' Trim affects only the comparison, and the key is written out untouched. The match is
            ' case-sensitive, which works because ReturnConexionParts has already lowercased every
            ' key.
            Select Case Trim(Item.Comando)
                Case "user id"
                    verificado = 1
                Case "password"
                    verificado = 1
                Case "jet oledb:database password"
                    verificado = 1
                Case "data source"
                    verificado = 1
                Case "initial catalog"
                    verificado = 1
                Case Else
                    verificado = 0
            End Select

            If verificado = 1 Then
                ' Item is the loop's own copy of the structure, so the masking changes the text
                ' built here but not the list passed in.
                Item.Resultado = "(Datos Privados)"
            End If

            ' Each pair is followed by "; ", so a non-empty result always ends with that separator
            ' and an empty list yields an empty string.
            final = final & Item.Comando & "=" & Item.Resultado & "; "

        Next

        Return final
    End Function

    ''' <summary>
    ''' Duplica las comillas simples de un texto para usarlo dentro de un literal SQL
    ''' </summary>
    Private Function SqlTexto(ByVal valor As String) As String
        ' Nothing becomes an empty SQL string, so a missing text value is stored as an empty text
        ' rather than as NULL.
        If valor Is Nothing Then
            Return ""
        End If
        ' Doubling keeps a quote inside the SQL literal: O'Neil becomes O''Neil, which the
        ' database stores and returns as O'Neil.
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' One key/value pair of a connection string. Comando holds the lowercased key, and Resultado
    ''' holds the value as it appeared.
    ''' </summary>
    Private Structure ConexionStringParts
        Dim Comando As String
        Dim Resultado As String
    End Structure
    ''' <summary>
    ''' Splits a connection string into key/value pairs: first on ";", then each piece on "=". Keys
    ''' are lowercased so that ArmarConexionStringPrivada can match them.
    ''' </summary>
    Private Function ReturnConexionParts(ByVal commandString As String) As List(Of ConexionStringParts)
        Dim MyRes As Object
        Dim values() As String = Split(commandString, ";")

        Dim leng As Integer = values.Count
        Dim final As New List(Of ConexionStringParts)
        Dim temp As ConexionStringParts
        Dim i As Integer
        ' Any error inside the loop, such as a piece with no "=", whose MyRes(1) does not exist,
        ' jumps to err and returns the pairs gathered so far. Example: "a=1;b=2;" splits into
        ' "a=1", "b=2" and "", and the empty third piece ends the loop with two pairs.
        On Error GoTo err
        For i = 0 To leng - 1
            MyRes = Split(values(i), "=")
            temp.Comando = LCase(MyRes(0))
            ' Only the text between the first and second "=" is kept, so a value that itself
            ' contains "=" is cut at that sign.
            temp.Resultado = MyRes(1)

            ' temp is reused, but adding a structure stores a copy, so each list entry keeps its
            ' own key and value.
            final.Add(temp)
        Next

err:
        Return final
    End Function

#End Region

#Region "Funciones Privadas de conexión"

    ''' <summary>
    ''' Conectar a la base de datos, con un ConnectionString predefinido en la base local
    ''' </summary>
    Private Function conectar() As Boolean

        ' Returns True only when a fresh connection is open. The forced-error check comes first,
        ' so while it is set the previous connection and recordset are left exactly as they were.
        If _ErrorForzado = True Then
            ErrDefinicion = "No se conecto por: Error Forzado"
            Return False
        End If


        ' Every call closes the previous connection and builds a new recordset and connection, and
        ' all methods share these two fields. A caller cannot keep a recordset open across another
        ' call on this class.
        If Not Conexion Is Nothing AndAlso Conexion.State = 1 Then Conexion.Close()
        objrs = New ADODB.Recordset
        Conexion = New ADODB.Connection
        Conexion.ConnectionString = ConexionString
        Try
            ' An open failure, such as a missing file or a missing provider, is caught below and
            ' becomes a False result instead of an exception for the caller.
            Conexion.Open()
            Return True
        Catch ex As Exception
            ErrDefinicion = "No se conecto por: " & ex.Message
            ' The connection string is parsed and its sensitive values are masked before logging,
            ' so the log shows the keys but not the file path or the credentials.
            Dim comandos As List(Of ConexionStringParts) = ReturnConexionParts(ConexionString)
            Logging.AddLog(LoggingInfo.TiposLOG.LOG_error, "Error de conexion con la base de datos: " & ex.Message, 0, "Conexion String: " & ArmarConexionStringPrivada(comandos), NombreModulo)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Forzar un error de conexion
    ''' </summary>
    Public Sub ForzarError()
        ' From now on, readers return their empty result (an empty list, Nothing, "" or -1), and
        ' writers return or exit without running any SQL.
        _ErrorForzado = True
    End Sub

    ''' <summary>
    ''' Conseguir el ID siguiente para registar un objeto
    ''' </summary>
    Public Function NuevoID(ByVal Tabla As String) As Integer
        Dim id As Integer = -1
        If Not conectar() Then
            Return id
        End If
        id = 0
        Try
            ' Tabla is placed straight into the SQL, so it must be a table name supplied by code.
            strsql = "Select TOP 1 ID from " & Tabla & " order by ID desc"

            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' On an empty table, reading Fields at EOF raises. The Catch leaves id at 0, so the
            ' Finally step returns 1.
            id = objrs.Fields(0).Value.ToString

            objrs.Close()
        Catch ex As Exception

        Finally
            ' Finally runs on both the success path and the failure path, so the increment is
            ' applied exactly once.
            id = id + 1

            Try
                ' After a successful read the recordset is already closed, so this Close raises
                ' and the error is ignored. After a failed read it closes the recordset that is
                ' still open.
                objrs.Close()
            Catch ex As Exception

            End Try

        End Try

      
        Return id

    End Function

    ''' <summary>
    ''' Waits about 1500 ms by polling the clock and pumping window messages with DoEvents. Other UI
    ''' events, including ones that call back into this class, can run during the wait. Always
    ''' returns True.
    ''' </summary>
    Public Function controlTc() As Boolean
        ' Converts ticks to whole milliseconds. With a Frequency of 10,000,000 ticks per second
        ' the divisor is 10,000, so a timestamp of 25,000,000 ticks reads as 2,500 and the loop
        ' ends once the clock reads 4,000.
        Dim t0 As Long = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
        Dim t1 As Long = t0 + 1500
        While t1 > t0
            t0 = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
            Application.DoEvents()
        End While
        Return True
    End Function
#End Region

#Region "Funciones de Escritura y Lectura a la base de datos"


#Region "Efectores de objetos"

    ''' <summary>
    ''' With nuevo True, inserts a Paginas row keyed by pagina.ID. Otherwise, updates the name and
    ''' address of the row with that ID. It returns False only when conectar fails; an error in the
    ''' statement itself reaches the caller as an exception.
    ''' </summary>
    Private Function AgregarPaginaWeb(ByVal pagina As ConexStructure.PaginaWeb, ByVal nuevo As Boolean) As Boolean

        If nuevo = True Then
            Dim id As Integer = NuevoID("Paginas")
            Dim sqlcomando As String = ""
            sqlcomando = "Insert into Paginas(ID, Nombre, Web) values (" & pagina.ID & ", '" & SqlTexto(pagina.Nombre) & "',  '" & SqlTexto(pagina.Web) & "');"

            If Not conectar() Then
                Return False
            End If
            ' Opening a recordset with an INSERT or UPDATE runs the statement, and no rows come
            ' back to read.
            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update Paginas set Nombre = '" & SqlTexto(pagina.Nombre) & _
                "', Web = '" & SqlTexto(pagina.Web) & "' where ID = " & pagina.ID & ";"

            If Not conectar() Then
                Return False
            End If
            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Inserts or updates a Descargas row keyed by pagina.ID, with the same return and error
    ''' behaviour as AgregarPaginaWeb.
    ''' </summary>
    Private Function AgregarPaginaDescarga(ByVal pagina As ConexStructure.PaginaDescarga, ByVal Nuevo As Boolean) As Boolean

        If Nuevo = True Then
            Dim strcomando As String = ""
            ' Web is the numeric ID of a Paginas row and goes into the SQL unquoted.
            ' CargarPaginasDescarga reads it back with Int.
            strcomando = "Insert into Descargas(ID, Web, Nombre, FolioDescarga) values (" _
                & pagina.ID & ", " & pagina.Web & ",  '" & SqlTexto(pagina.Nombre) & "', '" & SqlTexto(pagina.FolioDescarga) & "' );"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(strcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        Else
            Dim strcomando As String = ""
            strcomando = "Update Descargas set Nombre = '" & SqlTexto(pagina.Nombre) & "', Web = " & pagina.Web & _
                ", FolioDescarga = '" & SqlTexto(pagina.FolioDescarga) & "'  where ID = " & pagina.ID & ";"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(strcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts or updates an ODBC row keyed by DataODBC.ID. Ping and Habilitada are placed
    ''' unquoted, as numbers, and CargarODBCs reads them back with Int.
    ''' </summary>
    Private Function GuardarNuevoODBC(ByVal DataODBC As ConexStructure.ODBCConexion, ByVal nuevo As Boolean) As Boolean

        If nuevo = True Then
            Dim sqlcomando As String = ""
            sqlcomando = "Insert into ODBC(ID, Nombre, Base, IPDns, Puerto, Usuario, Ping, Habilitado) values (" & _
                 DataODBC.ID & ", '" & SqlTexto(DataODBC.Nombre) & "',  '" & SqlTexto(DataODBC.BASEDefecto) & "', '" & SqlTexto(DataODBC.IPDns) & _
                 "', " & DataODBC.Puerto & ", '" & SqlTexto(DataODBC.Usuario) & "', " & _
                DataODBC.ping & ", " & DataODBC.Habilitada & ");"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return True
        Else
            Dim sqlcomando As String = ""

            sqlcomando = "Update ODBC set Nombre = '" & SqlTexto(DataODBC.Nombre) & "', Base ='" & SqlTexto(DataODBC.BASEDefecto) & "', IPDns ='" & _
                SqlTexto(DataODBC.IPDns) & "', Puerto =" & DataODBC.Puerto & ", Usuario ='" & SqlTexto(DataODBC.Usuario) & "', Ping =" & DataODBC.ping & ", Habilitado =" & DataODBC.Habilitada & _
                " where ID = " & DataODBC.ID

            If Not conectar() Then
                Return False
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' Only the update path waits about 1.5 s after its statement, and the insert path
            ' returns at once.
            controlTc()

            Return True
        End If
    End Function

    ''' <summary>
    ''' Agrega un sistema a la base de datos
    ''' </summary>
    ''' <param name="sistema">Sistema a guardar</param>
    Private Function AgregarSistema(ByVal sistema As AgenStructures.Sistema, ByVal nuevo As Boolean)

        ' Inserts or updates a Sistemas row keyed by sistema.ID. ODBC1, ODBC2, TipoSistema and
        ' WebDescarga hold numeric IDs that refer to rows of other local tables.
        If nuevo = True Then
            Dim Colorstr As String = ""

            ' The button color is stored as "A,R,G,B," with a trailing comma. Opaque red becomes
            ' "255,255,0,0,", and CargarSistemas splits it back and uses the first four parts.
            Colorstr = sistema.ColorBoton.A.ToString() & "," & sistema.ColorBoton.R.ToString() & "," & sistema.ColorBoton.G.ToString() & "," & sistema.ColorBoton.B.ToString() & ","

            strsql = "Insert into Sistemas (ID, Nombre, EmpresaPath, ColorBoton, ODBC1, ODBC2, TipoSistema, WebDescarga, PathSistema, Habilitado, OrdenSistema) Values (" _
                & sistema.ID & ", '" & SqlTexto(sistema.Nombre) & "', '" & SqlTexto(sistema.EmpresaPath) & "', '" & Colorstr & "', " _
                & sistema.CBODBC1 & ", " & sistema.CBODBC2 & ", " & sistema.TipoSistema & ", " & sistema.WebDescarga & ", '" & SqlTexto(sistema.PathSistema) & _
                "', " & sistema.Habilitado & ", " & sistema.Orden_Carga & ");"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        Else
            Dim sqlcomando As String = ""
            Dim Colorstr As String = ""
            Colorstr = sistema.ColorBoton.A.ToString() & "," & sistema.ColorBoton.R.ToString() & "," & sistema.ColorBoton.G.ToString() & "," & sistema.ColorBoton.B.ToString() & ","

            sqlcomando = "Update Sistemas set " & _
                " Nombre = '" & SqlTexto(sistema.Nombre) & "', EmpresaPath = '" & SqlTexto(sistema.EmpresaPath) & "', ColorBoton = '" & Colorstr & _
                "', ODBC1 = " & sistema.CBODBC1 & ", ODBC2 = " & sistema.CBODBC2 & ", TipoSistema = " & sistema.TipoSistema & ", WebDescarga = " & sistema.WebDescarga & _
                ", PathSistema = '" & SqlTexto(sistema.PathSistema) & "', Habilitado = " & sistema.Habilitado & _
                ", OrdenSistema = " & sistema.Orden_Carga & " where ID = " & sistema.ID & ";"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Agrega una agencia a la base local
    ''' </summary>
    Private Function AgregarAgencia(ByVal Agencia As AgenStructures.Agencia, ByVal nuevo As Boolean) As Integer

        ' Returns -1 when conectar fails. Otherwise the insert path returns Agencia.id, and the
        ' update path returns 0, since False converts to that Integer.
        If nuevo = True Then
            strsql = "Insert into Agencia (ID, Nombre, CodPrincipal, CodPlu, CodEnco) Values (" _
                & Agencia.id & ", '" & SqlTexto(Agencia.Nombre) & "', '" & SqlTexto(Agencia.CodAge) & "', '" & SqlTexto(Agencia.CodPlu) & "', '" & SqlTexto(Agencia.CodEnco) & "');"
            If Not conectar() Then
                Return -1
            End If
            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return Agencia.id
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update Agencia set " &
                " Nombre = '" & SqlTexto(Agencia.Nombre) & "', CodPrincipal = '" & SqlTexto(Agencia.CodAge) & "', CodPlu = '" & SqlTexto(Agencia.CodPlu) &
                "', CodEnco = '" & SqlTexto(Agencia.CodEnco) & "' where ID = " & Agencia.id & ";"
            If Not conectar() Then
                Return -1
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return False
        End If

    End Function

    ''' <summary>
    ''' Agrega los datos de una agencia a la base local
    ''' </summary>
    Private Function AgregarDatosAgencia(ByVal ID As Integer, ByVal Datos As AgenStructures.DatosAgencia, ByVal nueva As Boolean) As Boolean

        ' AgenciaDatos holds one row per agency, keyed by the same ID as its Agencia row.
        ' CargarAgencia looks the row up by that ID.
        If nueva = True Then
            strsql = "Insert into AgenciaDatos (ID, Telefono, Celular, Encargado, Direccion, Localidad, CP, Provincia, Correo) Values (" _
                & ID & ", '" & SqlTexto(Datos.Telefono) & "', '" & SqlTexto(Datos.Celular) & "', '" & SqlTexto(Datos.Encargado) & "', '" & SqlTexto(Datos.Direccion) & "', '" & SqlTexto(Datos.Localidad) & "', '" & SqlTexto(Datos.CP) & "', '" & SqlTexto(Datos.Provincia) & "', '" & SqlTexto(Datos.Correo) & "');"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' Both paths pause about 1.5 s after the statement through controlTc, and UI events
            ' can run during that pause.
            controlTc()

            Return True
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update AgenciaDatos set " &
                      " Telefono = '" & SqlTexto(Datos.Telefono) & "', Celular = '" & SqlTexto(Datos.Celular) & "', Encargado = '" &
                       SqlTexto(Datos.Encargado) & "', Direccion = '" & SqlTexto(Datos.Direccion) & "', Localidad = '" &
                       SqlTexto(Datos.Localidad) & "', CP = '" & SqlTexto(Datos.CP) & "', Provincia = '" & SqlTexto(Datos.Provincia) & "', Correo = '" &
                       SqlTexto(Datos.Correo) & "' where ID = " & ID & ";"

            If Not conectar() Then
                Return False
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            controlTc()

            Return True
        End If

    End Function

    ''' <summary>
    ''' Agrega la asignación de un sistema en la agencia
    ''' </summary>
    ''' <param name="agencia">Agencia a cual se le asiganrán los sistemas</param>
    Private Function AgregarSistemaAgencia(ByVal agencia As Integer, ByVal sistema As AgenStructures.DatosSistema, ByVal nuevo As Boolean) As Integer

        ' Links a system to an agency in AgenciaSistemas, keyed by sistema.ID. It returns
        ' sistema.ID, or -1 when connecting fails on insert and 0 when it fails on update. The
        ' update changes the system and its codes but never the Agencia column.
        If nuevo = True Then
            strsql = "Insert into AgenciaSistemas (ID, Agencia, Sistema, CodAgencia, CodEmpresa, CodDefecto) Values (" & sistema.ID & ", " & agencia & ", " & sistema.Sistema & ", '" & _
                  SqlTexto(sistema.CodigoAgencia) & "' , '" & SqlTexto(sistema.CodigoEmpresa) & "', '" & SqlTexto(sistema.AgenciaDefecto) & "');"

            If Not conectar() Then
                Return -1
            End If
            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return sistema.ID
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update AgenciaSistemas set Sistema = " & sistema.Sistema & ", CodAgencia = '" & SqlTexto(sistema.CodigoAgencia) &
                "', CodEmpresa = '" & SqlTexto(sistema.CodigoEmpresa) & "', CodDefecto = '" & SqlTexto(sistema.AgenciaDefecto) & _
                "' where ID = " & sistema.ID & ";"
            If Not conectar() Then
                Return 0
            End If
            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return sistema.ID
        End If


    End Function

    ''' <summary>
    ''' Agrega un equipo a la agencia
    ''' </summary>
    Private Function AgregarEquipoAgencia(ByVal equipo As AgenStructures.EquipoAgencia, ByVal nuevo As Boolean) As Integer
        ' Inserts or updates an AgenciaEquipo row keyed by equipo.ID. On insert it returns the
        ' NuevoID value computed before the insert, which is one more than the highest ID stored
        ' at that moment. On update it returns equipo.ID, or 0 when conectar fails.
        If nuevo = True Then
            ' NuevoID opens its own connection, and the conectar call below replaces it before the
            ' insert runs.
            Dim id As Integer = NuevoID("AgenciaEquipo")
            strsql = "Insert into AgenciaEquipo (ID, Agencia, Nombre, Ubicacion) Values (" _
                & equipo.ID & ", " & equipo.Agencia & ", '" & SqlTexto(equipo.Nombre) & "', '" & SqlTexto(equipo.Ubicacion) & "');"
            If Not conectar() Then
                Return -1
            End If
            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return id
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update AgenciaEquipo set Nombre = '" & SqlTexto(equipo.Nombre) & "', Ubicacion = '" & SqlTexto(equipo.Ubicacion) & "' where ID = " & equipo.ID & ";"

            If Not conectar() Then
                Return False
            End If
            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return equipo.ID
        End If


    End Function

    ''' <summary>
    ''' Agrega la asignacion de un sistema par auna agencia/equipo
    ''' </summary>
    ''' <param name="Agencia">Agencia a asignar el equipo</param>
    ''' <param name="equipo">Equipo a asignar los sistema</param>
    ''' <param name="Sistema">Sistema a asignar a la agencia/equipo</param>
    ''' <returns>-1 o 0 si no se pudo guardar el sistema, >0 si se guardó</returns>
    Private Function AgregarSistemaEquipoAgencia(ByVal Agencia As AgenStructures.Agencia, ByVal Equipo As AgenStructures.EquipoAgencia, ByVal Sistema As AgenStructures.DatosSistema, ByVal nuevo As Boolean) As Integer

        ' Stores one system assignment for an agency's equipment in AgenciaEquipoSistemas.
        ' Agencia.id and Equipo.ID are taken from the structures passed in, and the row is keyed
        ' by Sistema.ID.
        If nuevo = True Then
            Dim id As Integer = NuevoID("AgenciaEquipoSistemas")
            ' NroCarpeta goes into the SQL unquoted, as a number. CargarSistemasEquipoAgencia
            ' reads it back as text and converts it implicitly.
            strsql = "Insert into AgenciaEquipoSistemas (ID, Agencia, Equipo, Sistema, CodAgencia, CodEmpresa, CodDefecto, NroCarpeta) values (" _
                & Sistema.ID & ", " & Agencia.id & ", " & Equipo.ID & ", " & Sistema.Sistema & ", '" & SqlTexto(Sistema.CodigoAgencia) & "', '" &
                    SqlTexto(Sistema.CodigoEmpresa) & "', '" & SqlTexto(Sistema.AgenciaDefecto) & "', " & Sistema.NroCarpeta & ");"

            If Not conectar() Then
                Return -1
            End If
            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            Return id
        Else
            Dim sqlcomando As String = ""
            sqlcomando = "Update AgenciaEquipoSistemas set CodAgencia = '" & SqlTexto(Sistema.CodigoAgencia) & "', CodEmpresa = '" & _
                SqlTexto(Sistema.CodigoEmpresa) & "', CodDefecto = '" & SqlTexto(Sistema.AgenciaDefecto) & "', NroCarpeta = " & Sistema.NroCarpeta & " where ID = " & Sistema.ID & ";"

            If Not conectar() Then
                Return 0
            End If

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Return Sistema.ID
        End If

    End Function

#End Region

#Region "Lectura de objetos"

    'Página Web
    Public Function CargarPaginasWeb() As List(Of ConexStructure.PaginaWeb)

        ' Returns an empty list when the connection fails or the table has no rows, so callers
        ' cannot tell those two cases apart. Exceptions raised while reading rows are not caught
        ' here and reach the caller.
        If Not conectar() Then
            Return New List(Of ConexStructure.PaginaWeb)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Nombre, Web from Paginas order by ID asc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of ConexStructure.PaginaWeb)
        End If

        ' The EOF check above guarantees at least one row, so MoveFirst has a row to move to.
        objrs.MoveFirst()

        Dim final As New List(Of ConexStructure.PaginaWeb)
        While Not objrs.EOF
            Dim tempdata As ConexStructure.PaginaWeb

            ' Int converts the field text through a Double and drops any fraction. A NULL field
            ' gives "" from ToString, and the conversion then throws.
            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Nombre = objrs.Fields(1).Value.ToString()
            tempdata.Web = objrs.Fields(2).Value.ToString()

            final.Add(tempdata)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return final

    End Function


    ''' <summary>
    ''' Returns a status code instead of a Boolean: 500 when conectar fails, 501 when the INSERT
    ''' raises, and 0 on success. Path.Nombre is written to the Path column.
    ''' </summary>
    Private Function AgregarPath(ByVal Path As ConexStructure.PathSistema) As Integer

        If Not conectar() Then
            Return 500
        End If
        Try
            Dim sqlcomando As String = "insert into PathsSistemas (ID, Path, Ejecutable, ini) Values (" & Path.ID & ",'" & SqlTexto(Path.Nombre) & "', '" & SqlTexto(Path.ArchivoExe) & "', '" & SqlTexto(Path.ArchivoIni) & "');"

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Catch ex As Exception
            Return 501
        End Try

        Return 0

    End Function

    'ODBC
    Public Function CargarODBCs() As List(Of ConexStructure.ODBCConexion)

        ' Loads every ODBC row in ascending ID order, with the same empty-list behaviour as
        ' CargarPaginasWeb. No password column is read or written by this class.
        If Not conectar() Then
            Return New List(Of ConexStructure.ODBCConexion)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Nombre, Base, IPDns, Puerto, Usuario, Ping, Habilitado from ODBC order by ID asc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of ConexStructure.ODBCConexion)
        End If

        objrs.MoveFirst()

        Dim final As New List(Of ConexStructure.ODBCConexion)
        While Not objrs.EOF
            Dim tempdata As ConexStructure.ODBCConexion
            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Nombre = objrs.Fields(1).Value.ToString()
            tempdata.BASEDefecto = objrs.Fields(2).Value.ToString()
            tempdata.IPDns = objrs.Fields(3).Value.ToString()
            tempdata.Puerto = Int(objrs.Fields(4).Value.ToString())
            tempdata.Usuario = objrs.Fields(5).Value.ToString()
            tempdata.ping = Int(objrs.Fields(6).Value.ToString())
            tempdata.Habilitada = Int(objrs.Fields(7).Value.ToString())


            final.Add(tempdata)

            objrs.MoveNext()
        End While

        objrs.Close()

        Return final
    End Function

    ''' <summary>
    ''' Builds the SQL before connecting, which makes no difference to the result. It returns
    ''' tipo.ID, or -1 when conectar fails, and IdIni is written unquoted, as a number.
    ''' </summary>
    Public Function AgregarTipoSistema(ByVal tipo As ConexStructure.TipoSistema) As Integer


        strsql = "Insert into TiposSistema (ID, Nombre, IniSistema) Values (" _
            & tipo.ID & ", '" & SqlTexto(tipo.Nombre) & "', " & tipo.IdIni & ");"

        If Not conectar() Then
            Return -1
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Return tipo.ID

    End Function


    ''' <summary>
    ''' Unlike the other list loaders, this one orders by ID descending, so the highest ID comes
    ''' first.
    ''' </summary>
    Public Function CargarTiposSistema() As List(Of ConexStructure.TipoSistema)

        If Not conectar() Then
            Return New List(Of ConexStructure.TipoSistema)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Nombre, IniSistema from TiposSistema order by ID desc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of ConexStructure.TipoSistema)
        End If

        objrs.MoveFirst()

        Dim tempdata As ConexStructure.TipoSistema
        Dim final As New List(Of ConexStructure.TipoSistema)
        While Not objrs.EOF

            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Nombre = objrs.Fields(1).Value.ToString()
            tempdata.IdIni = Int(objrs.Fields(2).Value.ToString())

            ' tempdata is declared outside the loop, but Add stores a copy of the structure, so
            ' earlier entries are not overwritten.
            final.Add(tempdata)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return final
    End Function

    ''' <summary>
    ''' Rows are ordered by the Path text descending, so "b" comes before "a". Tipo comes from the
    ''' TipoSistema column.
    ''' </summary>
    Public Function CargarPaths() As List(Of ConexStructure.PathSistema)

        If Not conectar() Then
            Return New List(Of ConexStructure.PathSistema)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, TipoSistema, Path, Ejecutable, Ini from PathsSistemas order by Path desc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of ConexStructure.PathSistema)
        End If

        objrs.MoveFirst()

        Dim final As New List(Of ConexStructure.PathSistema)
        While Not objrs.EOF
            Dim tempdata As ConexStructure.PathSistema
            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Tipo = Int(objrs.Fields(1).Value.ToString())
            tempdata.Nombre = objrs.Fields(2).Value.ToString()
            tempdata.ArchivoExe = objrs.Fields(3).Value.ToString()
            tempdata.ArchivoIni = objrs.Fields(4).Value.ToString()
            final.Add(tempdata)
            objrs.MoveNext()
        End While
        objrs.Close()

        Return final

    End Function

    'Pagina descarga
    Public Function CargarPaginasDescarga() As List(Of ConexStructure.PaginaDescarga)

        ' Loads the download pages in ascending ID order. Web is converted to the integer ID of a
        ' Paginas row.
        If Not conectar() Then
            Return New List(Of ConexStructure.PaginaDescarga)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Nombre, Web, FolioDescarga from Descargas order by ID asc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of ConexStructure.PaginaDescarga)
        End If

        objrs.MoveFirst()

        Dim final As New List(Of ConexStructure.PaginaDescarga)
        While Not objrs.EOF
            Dim tempdata As ConexStructure.PaginaDescarga

            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Nombre = objrs.Fields(1).Value.ToString()
            tempdata.Web = Int(objrs.Fields(2).Value.ToString())
            tempdata.FolioDescarga = objrs.Fields(3).Value.ToString()

            final.Add(tempdata)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return final

    End Function

    'Sistemas
    ''' <summary>
    ''' Cargar los sistemas de la agencia global
    ''' </summary>
    Public Function CargarSistemas() As List(Of AgenStructures.Sistema)

        ' Loads every row of the global systems table, ordered first by OrdenSistema and then by
        ' ID. The order of the returned list is therefore the load order.
        If Not conectar() Then
            Return New List(Of AgenStructures.Sistema)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Nombre, EmpresaPath, ColorBoton, ODBC1, ODBC2, TipoSistema, WebDescarga, PathSistema, Habilitado, OrdenSistema " & _
            "from Sistemas order by OrdenSistema, ID asc"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of AgenStructures.Sistema)
        End If

        objrs.MoveFirst()

        Dim final As New List(Of AgenStructures.Sistema)

        Dim MyRes As Object

        While Not objrs.EOF
            Dim tempdata As New AgenStructures.Sistema
            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Nombre = objrs.Fields(1).Value.ToString()
            tempdata.EmpresaPath = objrs.Fields(2).Value.ToString()
            ' "255,255,0,0," splits into five parts, and the empty fifth part is ignored. Each of
            ' the first four is converted implicitly to the color field's type. A stored value
            ' with fewer than four parts makes the index throw, and the exception reaches the
            ' caller.
            MyRes = Split(objrs.Fields(3).Value.ToString(), ",")
            tempdata.ColorBoton.A = MyRes(0)
            tempdata.ColorBoton.R = MyRes(1)
            tempdata.ColorBoton.G = MyRes(2)
            tempdata.ColorBoton.B = MyRes(3)
            tempdata.CBODBC1 = Int(objrs.Fields(4).Value.ToString())
            tempdata.CBODBC2 = Int(objrs.Fields(5).Value.ToString())
            tempdata.TipoSistema = Int(objrs.Fields(6).Value.ToString())
            tempdata.WebDescarga = CInt(objrs.Fields(7).Value.ToString())
            tempdata.PathSistema = objrs.Fields(8).Value.ToString()
            tempdata.Habilitado = Int(objrs.Fields(9).Value.ToString())
            tempdata.Orden_Carga = Int(objrs.Fields(10).Value.ToString())
            final.Add(tempdata)
            objrs.MoveNext()
        End While

        objrs.Close()

        Return final
    End Function


    ''' <summary>
    ''' Cargar la información de una agencia
    ''' </summary>
    Public Function CargarAgencia() As AgenStructures.Agencia

        ' Returns the first agency by Nombre in ascending order, so with several rows only that
        ' one is loaded. It returns Nothing when the connection fails, when the table is empty, or
        ' when any exception occurs, because everything below runs inside this Try.
        Try
            If Not conectar() Then
                Return Nothing
            End If

            Dim sqlcomando As String = ""
            sqlcomando = "Select ID, Nombre, CodPrincipal, CodPlu, CodEnco from Agencia order by Nombre asc"
            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            If objrs.EOF Then
                objrs.Close()
                Return Nothing
            End If

            objrs.MoveFirst()

            Dim agencia As New AgenStructures.Agencia
            agencia.id = Int(objrs.Fields(0).Value.ToString())
            agencia.Nombre = objrs.Fields(1).Value.ToString()
            agencia.CodAge = objrs.Fields(2).Value.ToString()
            agencia.CodPlu = objrs.Fields(3).Value.ToString()
            agencia.CodEnco = objrs.Fields(4).Value.ToString()

            objrs.Close()

            ' Reconnecting gives the second query a fresh connection and recordset. The first
            ' recordset has already been closed above.
            conectar()

            sqlcomando = "Select Telefono, Celular, Encargado, Direccion, Localidad, CP, Provincia, Correo from AgenciaDatos where ID = " & agencia.id

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

            ' When there is no AgenciaDatos row, the agency is returned without Datos. Its
            ' sistemas lists are still uninitialized.
            If objrs.EOF Then
                objrs.Close()
                Return agencia
            End If

            agencia.Datos.Telefono = objrs.Fields(0).Value.ToString()
            agencia.Datos.Celular = objrs.Fields(1).Value.ToString()
            agencia.Datos.Encargado = objrs.Fields(2).Value.ToString()
            agencia.Datos.Direccion = objrs.Fields(3).Value.ToString()
            agencia.Datos.Localidad = objrs.Fields(4).Value.ToString()
            agencia.Datos.CP = objrs.Fields(5).Value.ToString()
            agencia.Datos.Provincia = objrs.Fields(6).Value.ToString()
            agencia.Datos.Correo = objrs.Fields(7).Value.ToString()

            objrs.Close()

            ' Both sistemas lists are created empty only on this full path. Filling them is left
            ' to other loaders such as CargarSistemasAgencia.
            agencia.sistemas = New List(Of AgenStructures.Sistema)
            agencia.Equipo.sistemas = New List(Of AgenStructures.Sistema)

            Return agencia

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Cargar los sistemas asociados con una agencia
    ''' </summary>
    Public Function CargarSistemasAgencia(ByVal Agencia As AgenStructures.Agencia) As List(Of AgenStructures.DatosSistema)

        ' Loads the AgenciaSistemas rows whose Agencia column equals Agencia.id. NroCarpeta is not
        ' part of this table, so it stays at its default value.
        If Not conectar() Then
            Return New List(Of AgenStructures.DatosSistema)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select ID, Sistema, CodAgencia, CodEmpresa, CodDefecto from AgenciaSistemas" _
            & " where Agencia = " & Agencia.id
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of AgenStructures.DatosSistema)
        End If

        objrs.MoveFirst()

        Dim final As New List(Of AgenStructures.DatosSistema)
        Dim tempdata As AgenStructures.DatosSistema

        While Not objrs.EOF

            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Sistema = CInt(objrs.Fields(1).Value.ToString())
            tempdata.CodigoAgencia = objrs.Fields(2).Value.ToString()
            tempdata.CodigoEmpresa = objrs.Fields(3).Value.ToString()
            tempdata.AgenciaDefecto = objrs.Fields(4).Value.ToString()
            final.Add(tempdata)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return final
    End Function

    ''' <summary>
    ''' Carga la información de un equipo en la agencia
    ''' </summary>
    Public Function CargarEquipoAgencia(ByVal agencia As AgenStructures.Agencia) As AgenStructures.EquipoAgencia

        ' Returns the first AgenciaEquipo row of the agency, or Nothing when there is no
        ' connection or no row. No MoveFirst is needed, since a freshly opened recordset starts on
        ' its first row.
        Dim sqlcomando As String = ""

        If Not conectar() Then
            Return Nothing
        End If

        sqlcomando = "Select ID, Agencia, Nombre, Ubicacion from AgenciaEquipo where Agencia = " & agencia.id

        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return Nothing
        End If

        Dim final As AgenStructures.EquipoAgencia

        final.ID = Int(objrs.Fields(0).Value.ToString())
        final.Agencia = Int(objrs.Fields(1).Value.ToString())
        final.Nombre = objrs.Fields(2).Value.ToString()
        final.Ubicacion = objrs.Fields(3).Value.ToString()

        objrs.Close()

        Return final
    End Function

    ''' <summary>
    ''' Guardar la conexión de la base de datos
    ''' </summary>
    ''' <param name="sets">Datos de conexión</param>
    ''' <remarks>La contraseña se almacena encriptada, por lo cual se tiene que ingresar el valor de la passw desencriptada</remarks>
    Public Sub GuardarConexionBaseDatos(ByVal sets As ConexStructure.ConexionBaseDatos)
        ' Updates only the settings row with id 0. If that row is missing, the UPDATE changes
        ' nothing and no error is raised. ConexEncrip is saved as the marker text from
        ' EncriptResult.
        Dim sqlcomando As String = ""
        sqlcomando = "Update usuarioBD set ip = '" & SqlTexto(sets.IP) & "', puerto = " & sets.Puerto & ", base = '" & SqlTexto(sets.NombreBase) &
            "', usuario = '" & SqlTexto(sets.Usuario) & "', pass = '" & SqlTexto(sets.Pass) & "', tipoConex = " & sets.tipoConexion & ", ConexEncript = '" & EncriptResult(sets.ConexEncrip) & "' where id = 0"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

    End Sub

    ''' <summary>
    ''' Carga los datos de conexión de la base local, se tiene que desencriptar, si está cifrado
    ''' </summary>
    Public Function CargarConexionBaseDatos() As ConexStructure.ConexionBaseDatos

        ' Returns Nothing when the connection fails. When row 0 is missing, it returns settings
        ' with tipoConexion set to -1, which lets callers tell an unconfigured file apart from an
        ' unreachable one.
        Dim conectData As ConexStructure.ConexionBaseDatos
        conectData = New ConexStructure.ConexionBaseDatos
        Dim sqlcomando As String = ""
        sqlcomando = "Select Ip, Puerto, Base, Usuario, Pass, tipoConex, ConexEncript from usuarioBD where ID = 0"

        If Not conectar() Then
            Return Nothing
        End If

        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New ConexStructure.ConexionBaseDatos With {.tipoConexion = -1}
        End If

        objrs.MoveFirst()

        conectData.IP = objrs.Fields(0).Value.ToString()
        conectData.Puerto = Int(objrs.Fields(1).Value.ToString())
        conectData.NombreBase = objrs.Fields(2).Value.ToString()
        conectData.Usuario = objrs.Fields(3).Value.ToString()
        conectData.Pass = objrs.Fields(4).Value.ToString()
        conectData.tipoConexion = CInt(objrs.Fields(5).Value.ToString())
        conectData.ConexEncrip = DescriptResult(objrs.Fields(6).Value.ToString())
        ' Encriptada and Activa are set to True for every row loaded, whatever the stored values
        ' are.
        conectData.Encriptada = True
        conectData.Activa = True

        objrs.Close()

        Return conectData
    End Function

    ''' <summary>
    ''' Turns the stored marker back into a Boolean. Only exact text equal to the marker gives True,
    ''' and any other text gives False.
    ''' </summary>
    Private Function DescriptResult(ByVal datos As String) As Boolean
        If datos = "ConexionDataEncript" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes the marker for True and an empty text for False, so saving and then loading through
    ''' DescriptResult returns the same Boolean.
    ''' </summary>
    Private Function EncriptResult(ByVal datos As Boolean) As String
        If datos = True Then
            Return "ConexionDataEncript"
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Cargar los sistemas que tiene asignado una agencia/equipo
    ''' </summary>
    Public Function CargarSistemasEquipoAgencia(ByVal agencia As AgenStructures.Agencia, ByVal equipo As AgenStructures.EquipoAgencia) As List(Of AgenStructures.DatosSistema)

        ' Loads the system assignments that match both the agency ID and the equipment ID. An
        ' empty list means no connection or no matching rows.
        Dim sqlcomando As String = ""
        Dim result As New List(Of DatosSistema)

        If Not conectar() Then
            Return New List(Of AgenStructures.DatosSistema)
        End If

        sqlcomando = "Select ID, Sistema, CodAgencia, CodEmpresa, CodDefecto, NroCarpeta from AgenciaEquipoSistemas" _
            & " where Agencia = " & agencia.id & " and Equipo = " & equipo.ID
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return New List(Of AgenStructures.DatosSistema)
        End If

        objrs.MoveFirst()

        While Not objrs.EOF
            Dim tempdata As AgenStructures.DatosSistema
            tempdata.ID = Int(objrs.Fields(0).Value.ToString())
            tempdata.Sistema = Int(objrs.Fields(1).Value.ToString())
            tempdata.CodigoAgencia = objrs.Fields(2).Value.ToString()
            tempdata.CodigoEmpresa = objrs.Fields(3).Value.ToString()
            tempdata.AgenciaDefecto = objrs.Fields(4).Value.ToString()
            ' NroCarpeta is read as text and converted implicitly to the field's type, so a NULL
            ' value or non-numeric text throws here.
            tempdata.NroCarpeta = objrs.Fields(5).Value.ToString()
            result.Add(tempdata)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return result

    End Function
#End Region

#End Region


    ''' <summary>
    ''' Empties fourteen local tables one statement at a time, reconnecting before each one. If a
    ''' connection fails partway, the method stops and the remaining tables keep their rows. The
    ''' connection settings table usuarioBD is not touched.
    ''' </summary>
    Private Sub BorrarTablas()

        conectar()

        strsql = "DELETE from Agencia"

        If Not conectar() Then
            Exit Sub
        End If
        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from AgenciaEquipo"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from AgenciaDatos"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from TiposSistema"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from AgenciaEquipoSistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from AgenciaSistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from Conexiones"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from Descargas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from ODBC"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from Paginas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from PathsSistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from Sistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        ' Both printer tables are wiped too, which is why Recargar_a_Tablas reads the printers
        ' before calling this method.
        strsql = "DELETE from Impresora"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from Impresoras"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        ' Lets pending window messages run once the last delete has been sent.
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Empties only the five agency tables, leaving the global systems, pages, ODBC entries and
    ''' printers in place. With BorrarTodo True, it also resets the connection settings row.
    ''' </summary>
    Private Sub BorrarTablasAgencia(ByVal BorrarTodo As Boolean)

        conectar()

        strsql = "DELETE from Agencia"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from AgenciaEquipo"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        strsql = "DELETE from AgenciaDatos"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from AgenciaEquipoSistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        strsql = "DELETE from AgenciaSistemas"

        If Not conectar() Then
            Exit Sub
        End If

        objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)


        If BorrarTodo = True Then

            ' Overwrites row 0 of usuarioBD with fixed defaults and tipoConex 0. The ConexEncript
            ' column keeps its current value.
            strsql = "Update usuarioBD set ip='127.0.0.1', puerto=1433, base='CommanderNet', usuario= 'proximo', pass= '<password>', tipoConex=0 where id = 0"

            If Not conectar() Then
                Exit Sub
            End If

            objrs.Open(strsql, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        End If
    End Sub

    ''' <summary>
    ''' Replaces the whole local configuration with the data passed in. The sistemas parameter fills
    ''' the global Sistemas table, while Agencia.sistemas fills AgenciaSistemas and
    ''' Agencia.Equipo.sistemas fills AgenciaEquipoSistemas.
    ''' </summary>
    Public Sub Recargar_a_Tablas(ByVal Agencia As AgenStructures.Agencia, ByVal odbcs As List(Of ConexStructure.ODBCConexion), ByVal sistemas As List(Of AgenStructures.Sistema), _
                                 ByVal paginasWeb As List(Of ConexStructure.PaginaWeb), ByVal paginasDescarga As List(Of ConexStructure.PaginaDescarga), ByVal Listapaths As List(Of ConexStructure.PathSistema), _
                                 ByVal TiposSistema As List(Of ConexStructure.TipoSistema))

        RaiseEvent CantObjetoGuardado("Borrando datos antiguos")

        ' Each save step only inserts, so the old rows must be deleted first or the same IDs would
        ' be written twice. None of the Agregar results are checked. An exception in a later step
        ' leaves the tables wiped and only partly refilled. The printers do not come with the
        ' central data: those of the systems being saved and the default printer are read before
        ' the wipe and written back after it.
        Dim impresoras As New List(Of AgenStructures.ConfigImpresora)
        ' Printers are read only for the systems in the incoming list, so printer rows of any
        ' other system are lost in the wipe.
        For Each itemSistema In sistemas
            impresoras.AddRange(CargarImpresoras(itemSistema.ID))
        Next
        Dim impresora As String = CargarImpresora()
        BorrarTablas()
        ' GuardarImpresoras deletes only the rows of the first item's system. Since the wipe has
        ' just emptied the table, every item is inserted exactly once.
        GuardarImpresoras(impresoras)
        ' CargarImpresora returns an empty text both when no default printer row exists and when
        ' it cannot connect, so in either case no default printer is written back.
        If impresora <> "" Then
            GuardarImpresora(impresora)
        End If

        ' The wipe has already run at this point. An agency with id -1 therefore leaves every
        ' table but the printers empty and saves nothing else.
        If Agencia.id = -1 Then
            Exit Sub
        End If

        RaiseEvent CantObjetoGuardado("Guardando Agencia (1/11)")
        AgregarAgencia(Agencia, True)
        RaiseEvent CantObjetoGuardado("Guardando datos de agencia 2/11")
        AgregarDatosAgencia(Agencia.id, Agencia.Datos, True)
        RaiseEvent CantObjetoGuardado("Guardando Info de este equipo 3/11")
        AgregarEquipoAgencia(Agencia.Equipo, True)
        RaiseEvent CantObjetoGuardado("Guardando sistemas de este equipo 4/11")
        ' DoEvents after each row lets the window repaint and show the progress text. It also lets
        ' other UI events run in the middle of the save.
        For Each sistema In Agencia.sistemas
            AgregarSistemaAgencia(Agencia.id, sistema.DatosSistema, True)
            Application.DoEvents()
        Next
        RaiseEvent CantObjetoGuardado("Guardando datos generales 5/11")
        For Each sistema In Agencia.Equipo.sistemas
            AgregarSistemaEquipoAgencia(Agencia, Agencia.Equipo, sistema.DatosSistema, True)
        Next
        RaiseEvent CantObjetoGuardado("Guardando ... 6/11")
        ' Stages 6 to 11 save the global lists, each item inserted with its own ID. AgregarPath
        ' returns its codes and swallows its own errors, while the other steps let errors through.
        For Each itemSistema In sistemas
            AgregarSistema(itemSistema, True)
        Next
        RaiseEvent CantObjetoGuardado("Guardando listado de ODBCs 7/11")
        For Each odbc In odbcs
            GuardarNuevoODBC(odbc, True)
        Next
        RaiseEvent CantObjetoGuardado("Guardando listado de webs de desgarga 8/11")
        For Each Pagina In paginasWeb
            AgregarPaginaWeb(Pagina, True)
        Next
        RaiseEvent CantObjetoGuardado("Guardando listado de folios de descarga 9/11")
        For Each pagina In paginasDescarga
            AgregarPaginaDescarga(pagina, True)
        Next
        RaiseEvent CantObjetoGuardado("Guardando listado de Paths 10/11")
        For Each path In Listapaths
            AgregarPath(path)
        Next
        RaiseEvent CantObjetoGuardado("Guardando listado de tipos de sistema 11/11")
        For Each tipo In TiposSistema
            AgregarTipoSistema(tipo)
        Next


    End Sub

    ''' <summary>
    ''' Rewrites only the agency, its data, its equipment and their system links, keeping the
    ''' connection settings, the global lists and the printers. With an id of -1, the agency tables
    ''' are left empty.
    ''' </summary>
    Public Sub Guardar_Datos_Internos(ByVal agencia As AgenStructures.Agencia)

        BorrarTablasAgencia(False)

        If agencia.id = -1 Then
            Exit Sub
        End If

        AgregarAgencia(agencia, True)
        AgregarDatosAgencia(agencia.id, agencia.Datos, True)
        AgregarEquipoAgencia(agencia.Equipo, True)
        For Each Sistema In agencia.sistemas
            AgregarSistemaAgencia(agencia.id, Sistema.DatosSistema, True)
        Next

        ' On Error takes effect only from here, so an error in the equipment-systems loop silently
        ' ends the method. Errors in the earlier steps reach the caller.
        On Error GoTo Err
        For Each Equipo In agencia.Equipo.sistemas
            AgregarSistemaEquipoAgencia(agencia, agencia.Equipo, Equipo.DatosSistema, True)
        Next
Err:
    End Sub

    ''' <summary>
    ''' Returns the printer settings stored for one system ID, or an empty list when conectar fails.
    ''' IDConfig receives the Sistema column, so it holds the system ID.
    ''' </summary>
    Public Function CargarImpresoras(ByVal idSistema As Integer) As List(Of AgenStructures.ConfigImpresora)

        If Not conectar() Then
            Return New List(Of AgenStructures.ConfigImpresora)
        End If

        Dim sqlcomando As String = ""
        sqlcomando = "Select Sistema, Empresa, Tipo from Impresoras where Sistema = " & idSistema
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        Dim final As New List(Of AgenStructures.ConfigImpresora)
        ' No separate EOF check is needed here: an empty result makes this loop run zero times.
        While Not objrs.EOF

            Dim temp As AgenStructures.ConfigImpresora
            temp.IDConfig = CInt(objrs.Fields(0).Value.ToString())
            temp.Empresa = objrs.Fields(1).Value.ToString()
            temp.TipoImpresion = objrs.Fields(2).Value.ToString()

            final.Add(temp)

            objrs.MoveNext()

        End While

        objrs.Close()

        Return final
    End Function

    Public Sub GuardarImpresoras(ByVal Impresoras As List(Of AgenStructures.ConfigImpresora))

        ' An empty list saves nothing, since Item(0) would throw on it.
        If Impresoras.Count = 0 Then
            Exit Sub
        End If

        If Not conectar() Then
            Exit Sub
        End If

        ' Only rows whose Sistema equals the first item's IDConfig are deleted, and then every item
        ' is inserted. Items with another IDConfig therefore add to whatever rows already exist for
        ' that system.
        Dim impActual As ConfigImpresora = Impresoras.Item(0)
        Dim sistemaSel As Integer = impActual.IDConfig
        Dim sqlcomando As String = ""
        sqlcomando = "Delete from Impresoras where Sistema = " & sistemaSel

        ' Example: items with IDConfig 3, 3 and 5 delete the rows of system 3 and then insert
        ' three rows, leaving any earlier rows of system 5 in place beside the new one.
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        For Each item In Impresoras

            sqlcomando = "Insert into Impresoras(Sistema, Empresa, Tipo) Values (" & item.IDConfig & ", '" & SqlTexto(item.Empresa) & "', '" & SqlTexto(item.TipoImpresion) & "');"

            objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' Lets window messages run between inserts, so a long list does not freeze the window.
            Application.DoEvents()

        Next

    End Sub

    ''' <summary>
    ''' Returns the Impresora text of the row with the highest ID. It returns an empty text when the
    ''' table is empty or no connection can be made.
    ''' </summary>
    Public Function CargarImpresora() As String

        Dim sqlcomando As String = ""
        Dim impresoraFinal As String
        sqlcomando = "Select TOP 1 Impresora from Impresora order by ID desc"

        If Not conectar() Then
            Return ""
        End If

        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If objrs.EOF Then
            objrs.Close()
            Return ""
        End If
        impresoraFinal = objrs.Fields(0).Value.ToString()
        objrs.Close()
        Return impresoraFinal

    End Function

    Public Sub GuardarImpresora(ByVal Impresora As String)
        If Not conectar() Then
            Exit Sub
        End If

        ' GuardarImpresora always writes ID 0, so deleting that ID first keeps a single default
        ' printer row. Rows with other IDs are left as they are.
        Dim sqlcomando As String = "Delete from Impresora where ID = 0"
        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        Application.DoEvents()
        controlTc()

        ' The same connection is used for both statements. Each statement is followed by a pause
        ' of about 1.5 s through controlTc, during which UI events can run.
        sqlcomando = "Insert Into Impresora (ID, Impresora) values(0, '" & SqlTexto(Impresora) & "');"

        objrs.Open(sqlcomando, Conexion, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        controlTc()

    End Sub

End Class
