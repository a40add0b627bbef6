Imports System.IO
Imports System.Windows.Forms
Imports ADODB

''' <summary>
''' The data methods reach the database through Conectar, which closes any open ADO connection and
''' builds a new Connection and Recordset from DataConexionSQL. The instance therefore holds one
''' live connection and one shared recordset (objrs). A query's rows must be read and objrs closed
''' before the next statement opens. Writes run as objrs.Open with the statement text. On the Access
''' backend most writes are followed by controlTc, which blocks for some seconds while pumping UI
''' messages.
''' </summary>
Public Class Conexion
    ''' <summary>
    ''' Raised only by CargarAgencias, with a two-digit percentage text such as "37%". idModulo is 1
    ''' while agency rows are read and 2 while their contact data is fetched.
    ''' </summary>
    Event SetProgreso(ByVal Progreso As String, ByVal idModulo As Integer)

    'Declaraciones comunes
    Private _ErrorForzado As Boolean
    Dim Encriptacion As New Encriptacion
    Dim Logging As New LoggingInfo
    ''' <summary>
    ''' The Access database file is fixed at bd\commander.accdb below the executable's folder. The
    ''' Access branches of Conectar and ConectarTest use this path and ignore any server fields.
    ''' </summary>
    Dim BasePath As String = Application.StartupPath & "\bd\commander.accdb"
    Dim ConexionStringAccess As String = "provider = microsoft.ace.oledb.12.0;data source = " & BasePath & ";"
    ''' <summary>
    ''' Computed from a fixed literal when the instance is created. It is the key for every
    ''' encryption and decryption of connection fields in this class.
    ''' </summary>
    Dim passEnc As String = Encriptacion.GenerarClaveBase64("<CLAVE_ENCRIPTACION>")

    ''' <summary>
    ''' Key/value pair produced by ReturnConexionParts. Comando holds the lower-cased keyword of one
    ''' connection-string segment and Resultado the text after its "=". The pairs are used only to
    ''' rebuild a masked connection string for the error log.
    ''' </summary>
    Private Structure ConexionStringParts
        Dim Comando As String
        Dim Resultado As String
    End Structure

    'Declaraciones exclusivas de SQL 2012 Express
    Private ConexionAdo As ADODB.Connection
    ''' <summary>
    ''' Single recordset shared by all queries and writes. Conectar replaces it with a new object on
    ''' every call, so a recordset being iterated is discarded whenever another method reconnects.
    ''' </summary>
    Private objrs As New ADODB.Recordset
    Private strsql As String
    Private ErrDefinicion As String
    ''' <summary>
    ''' Current connection settings. After SetConexionBD the user, password, server and database
    ''' name are held encrypted, and Conectar decrypts them each time it connects.
    ''' </summary>
    Private DataConexionSQL As New ConexStructure.ConexionBaseDatos
    ''' <summary>
    ''' 0 after a successful connection and 1 after any failed or forced-failed attempt.
    ''' ErrDefinicion carries the matching text.
    ''' </summary>
    Private ErrNumber As Integer = 0
    ''' <summary>
    ''' Module name passed to the logger with each connection-failure entry.
    ''' </summary>
    Private NombreModulo As String = "Conexion_ext"

    ''' <summary>
    ''' Encrypts the four text fields an SQL Server connection needs (user, password, server,
    ''' database name) with passEnc and marks the result Encriptada. Port, type and ConexEncrip are
    ''' passed through unchanged. For Access no field is touched and only the flag is set, because
    ''' the Access connection string never reads these fields. Calling it on data already encrypted
    ''' would encrypt it twice, so SetConexionBD checks Encriptada first.
    ''' </summary>
    Public Function EncriptarDatos(datos As ConexStructure.ConexionBaseDatos) As ConexStructure.ConexionBaseDatos
        If datos.tipoConexion = ConexStructure.TiposConexion.Acces Then
            datos.Encriptada = True
            Return datos
        End If
        Dim Resultado As ConexStructure.ConexionBaseDatos = datos

        Resultado.Usuario = Encriptacion.EncriptarCipher(datos.Usuario, passEnc)
        Resultado.Pass = Encriptacion.EncriptarCipher(datos.Pass, passEnc)
        Resultado.IP = Encriptacion.EncriptarCipher(datos.IP, passEnc)
        Resultado.NombreBase = Encriptacion.EncriptarCipher(datos.NombreBase, passEnc)
        Resultado.ConexEncrip = datos.ConexEncrip
        Resultado.Encriptada = True
        Return Resultado
    End Function

    ''' <summary>
    ''' Inverse of EncriptarDatos: decrypts user, password, server and database name with the same
    ''' key and clears Encriptada. For Access it only clears the flag. Conectar and ConectarTest
    ''' call it on every SQL Server connect, so the stored fields must be in encrypted form by then.
    ''' </summary>
    Public Function DesencriptarDatos(datos As ConexStructure.ConexionBaseDatos) As ConexStructure.ConexionBaseDatos
        If datos.tipoConexion = ConexStructure.TiposConexion.Acces Then
            datos.Encriptada = False
            Return datos
        End If
        Dim Resultado As ConexStructure.ConexionBaseDatos = datos

        Resultado.Usuario = Encriptacion.DesencriptarCipher(datos.Usuario, passEnc)
        Resultado.Pass = Encriptacion.DesencriptarCipher(datos.Pass, passEnc)
        Resultado.IP = Encriptacion.DesencriptarCipher(datos.IP, passEnc)
        Resultado.NombreBase = Encriptacion.DesencriptarCipher(datos.NombreBase, passEnc)
        Resultado.ConexEncrip = datos.ConexEncrip
        Resultado.Encriptada = False
        Return Resultado
    End Function

    ''' <summary>
    ''' Returns True when the four fields decrypt without an exception and False otherwise. The
    ''' decrypted result is discarded. This only shows the stored values are readable with this key,
    ''' not that a server accepts them.
    ''' </summary>
    Public Function TestearDatos(datos As ConexStructure.ConexionBaseDatos) As Boolean
        Try
            DesencriptarDatos(datos)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    'Escritura de lectura de datos de conexion
    Public WriteOnly Property SetConexionBD() As ConexStructure.ConexionBaseDatos
        Set(value As ConexStructure.ConexionBaseDatos)
            ' Encriptada decides the path. Plain settings are encrypted before storing;
            ' already-encrypted ones are stored as they are. This keeps DataConexionSQL in the
            ' encrypted form Conectar expects.
            If Not value.Encriptada Then
                DataConexionSQL = EncriptarDatos(value)
            Else
                DataConexionSQL = value
            End If
        End Set
    End Property

    Public ReadOnly Property GetErrNumber As Integer
        Get
            Return ErrNumber
        End Get
    End Property

    ''' <summary>
    ''' Switches only the backend type; the stored server fields remain. Setting True after
    ''' SetConexionBD makes Conectar take the SQL Server branch with those fields.
    ''' </summary>
    Public WriteOnly Property ConexionEsSql As Boolean
        Set(value As Boolean)
            Select Case value
                Case False
                    DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.Acces
                Case True
                    DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.SqlExpress
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Reports the configured backend type only. It reads tipoConexion and does not check whether a
    ''' connection actually opened; any other type value yields "No Conectado".
    ''' </summary>
    Public ReadOnly Property GetTipoConexionString
        Get
            If DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.Acces Then
                Return "Conectado a Access"
            ElseIf DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.SqlExpress Then
                Return "Conectado a SQL Server"
            End If
            Return "No Conectado"

        End Get

    End Property

    ''' <summary>
    ''' Stores the value exactly as given, without encryption. Conectar decrypts the IP field before
    ''' use, so a value set here must already be in encrypted form.
    ''' </summary>
    Public WriteOnly Property ConexionDNS As String
        Set(value As String)
            DataConexionSQL.IP = value
        End Set
    End Property

    ''' <summary>
    ''' If the assignment throws, the port falls back to 1433, the standard SQL Server port.
    ''' Conectar writes the port after the comma in Data Source.
    ''' </summary>
    Public WriteOnly Property ConexionPuerto As Integer
        Set(value As Integer)
            Try
                DataConexionSQL.Puerto = value
            Catch ex As Exception
                DataConexionSQL.Puerto = 1433
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stored as given while Conectar decrypts this field, so the value must already be encrypted,
    ''' as with ConexionDNS.
    ''' </summary>
    Public WriteOnly Property NombreBaseDatos As String
        Set(value As String)
            DataConexionSQL.NombreBase = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as NombreBaseDatos: no encryption here, decryption in Conectar.
    ''' </summary>
    Public WriteOnly Property UsuarioBaseDatos As String
        Set(value As String)
            DataConexionSQL.Usuario = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the whole settings block without encrypting, unlike SetConexionBD. Encriptada and
    ''' the field contents are taken exactly as supplied.
    ''' </summary>
    Public WriteOnly Property DatosConexionSQL() As ConexStructure.ConexionBaseDatos
        Set(value As ConexStructure.ConexionBaseDatos)
            DataConexionSQL = value
        End Set
    End Property


    Public ReadOnly Property LeerDatosConexion As ConexStructure.ConexionBaseDatos
        Get
            Return DataConexionSQL
        End Get
    End Property

    'Funciones Comunes

    Public Sub SetLoggingPath()
        ' Chooses where connection-failure logs go: logs under the executable folder, or the
        ' executable folder itself when logs cannot be created. MkDir throws when the folder
        ' already exists or cannot be made. That error is swallowed, and the Exists check below
        ' decides instead.
        Try
            MkDir(Application.StartupPath & "\logs")
        Catch ex As Exception

        End Try
        If Directory.Exists(Application.StartupPath & "\logs") Then
            Logging.PathArchivo = Application.StartupPath & "\logs"
        Else
            Logging.PathArchivo = Application.StartupPath

        End If

    End Sub
    ''' <summary>
    ''' Opens the connection for the current settings and returns True or False, as Object because
    ''' no return type is declared. ErrNumber and ErrDefinicion record the outcome. Data methods
    ''' call it first, and several call it again between statements, each time discarding the
    ''' previous connection and objrs.
    ''' </summary>
    Public Function Conectar()
        ' State 1 is ADO's adStateOpen. An open connection is closed before its Connection and
        ' Recordset objects are replaced.
        If Not ConexionAdo Is Nothing AndAlso ConexionAdo.State = 1 Then ConexionAdo.Close()
        If DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.Acces Then
            ' Only ForzarError sets this flag. After it runs, every Access connection attempt on
            ' this instance jumps to ConnError and fails with the ErrorForzado text. The SQL
            ' Server branch does not check the flag.
            If _ErrorForzado = True Then GoTo ConnError

            objrs = New Recordset
            ConexionAdo = New Connection
            ConexionAdo.ConnectionString = ConexionStringAccess

            Try
                ConexionAdo.Open()
                ErrNumber = 0
                ErrDefinicion = ""
                Return True
            Catch ex As Exception
                'Error handler 
                ErrNumber = 1
                ErrDefinicion = "No se conecto por: " & ex.Message
                Return False
            End Try
        Else
            Dim ConexionString As String = ""
            Dim DataLoggable As List(Of ConexionStringParts)
            Try
                objrs = New Recordset
                ConexionAdo = New Connection

                Dim dConex As ConexStructure.ConexionBaseDatos = DesencriptarDatos(DataConexionSQL)

                ' Builds an MSOLEDBSQL string with server and port joined by a comma. For IP srv01
                ' and Puerto 1433 the Data Source part reads "Data Source=srv01,1433;".
                ConexionString = "Provider=MSOLEDBSQL;"
                ConexionString += "Data Source=" & dConex.IP & "," & dConex.Puerto
                ConexionString += ";"
                ConexionString += "Initial Catalog=" & dConex.NombreBase & ";"
                ConexionString += "User Id=" & dConex.Usuario & " ;"
                ConexionString += "Password=" & dConex.Pass & "; Encrypt=true;"
                'Con cifrado de certificado
                If dConex.ConexEncrip Then
                    ConexionString += "Encrypt=true;"
                Else
                    ConexionString += "Encrypt=false;"
                End If


                ConexionAdo.ConnectionString = ConexionString

                ConexionAdo.Open()
                ErrNumber = 0
                ' The success text differs from the Access branch, which leaves ErrDefinicion
                ' empty.
                ErrDefinicion = "Conexion correcta"

                Return True

            Catch ex As Exception
                'Para todos los errores posibles
                ErrDefinicion = "No se conecto por: " & ex.Message

                ErrNumber = 1
                ' On failure the string is split into keyword/value pairs and logged with the user
                ' id, password, data source and initial catalog values replaced by "(Datos
                ' Privados)".
                DataLoggable = ReturnConexionParts(ConexionString)

                Logging.AddLog(LoggingInfo.TiposLOG.ERR, "Error de conexion con la base de datos: " & ex.Message, 0, "Conexion String: " & ArmarConexionStringPrivada(DataLoggable), NombreModulo)


                Return False
            End Try
            'Chequeo de conexion y obtencion de los strings necesario me dice si está correctamente conectado
        End If

' Reached only by the GoTo in the Access branch; every other path returns before it.
ConnError:     'Error handler 
        ErrDefinicion = "No se conecto por: ErrorForzado"
        ErrNumber = 1
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds a connection string for logging from the parsed pairs, masking the values of user
    ''' id, password, data source and initial catalog. Matching is exact on the lower-cased keyword,
    ''' so a keyword with a leading space, such as " encrypt", is kept verbatim. Example: pairs
    ''' (provider, MSOLEDBSQL) and (password, x) become "provider=MSOLEDBSQL; password=(Datos
    ''' Privados); ".
    ''' </summary>
    Private Function ArmarConexionStringPrivada(datos As List(Of ConexionStringParts)) As String
        Dim result As String = ""
        For Each objeto As ConexionStringParts In datos
            Dim Mostrar As Integer = 0
            Select Case objeto.Comando
                Case "user id"
                    Mostrar = 1
                Case "password"
                    Mostrar = 1
                Case "data source"
                    Mostrar = 1
                Case "initial catalog"
                    Mostrar = 1
                Case Else
                    Mostrar = 0
            End Select
            If Mostrar = 1 Then
                objeto.Resultado = "(Datos Privados)"
            End If
            result += objeto.Comando & "=" & objeto.Resultado & "; "
        Next
        Return result
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; O'Neil becomes
    ''' O''Neil. Text values concatenated into statements in this class pass through it, while
    ''' numeric values are concatenated as they are.
    ''' </summary>
    Private Function TextoSql(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    ''' <summary>
    ''' Splits on ";" and then on "=", lower-casing each keyword. The first segment without "=",
    ''' such as the empty text after a trailing ";", makes Temp(1) raise an error. On Error GoTo
    ''' Salir then returns the pairs collected so far. Example: "Provider=X;Data Source=s,1433;"
    ''' yields (provider, X) and (data source, s,1433) before the empty third segment ends the loop.
    ''' A value containing "=" keeps only the text between its first and second "=".
    ''' </summary>
    Private Function ReturnConexionParts(commandString As String) As List(Of ConexionStringParts)
        Dim values() As String = Split(commandString, ";")
        Dim count As Integer = values.Count
        Dim result As New List(Of ConexionStringParts)
        Dim TempValue As ConexionStringParts
        Dim Temp As Object
        On Error GoTo Salir
        For curCount As Integer = 0 To count - 1
            Temp = Split(values(curCount), "=")
            TempValue.Comando = LCase(Temp(0))
            TempValue.Resultado = (Temp(1))
            result.Add(TempValue)
        Next
Salir:
        Return result
    End Function

    ''' <summary>
    ''' Same connection sequence as Conectar, but for the settings passed in, which are not stored.
    ''' It still replaces ConexionAdo and objrs, so after a test the live connection points at the
    ''' tested database until Conectar runs again. The Access branch ignores conex fields and uses
    ''' the fixed file. Success leaves ErrDefinicion empty.
    ''' </summary>
    Public Function ConectarTest(conex As ConexStructure.ConexionBaseDatos)
        If Not ConexionAdo Is Nothing AndAlso ConexionAdo.State = 1 Then ConexionAdo.Close()
        If conex.tipoConexion = ConexStructure.TiposConexion.Acces Then
            If _ErrorForzado = True Then GoTo ConnError

            objrs = New Recordset
            ConexionAdo = New Connection
            ConexionAdo.ConnectionString = ConexionStringAccess

            Try
                ConexionAdo.Open()
                ErrNumber = 0
                ErrDefinicion = ""
                Return True
            Catch ex As Exception
                'Error handler 
                ErrNumber = 1
                ErrDefinicion = "No se conecto por: " & ex.Message
                Return False
            End Try
        Else
            Dim ConexionString As String = ""
            Dim DataLoggable As List(Of ConexionStringParts)
            Try
                objrs = New Recordset
                ConexionAdo = New Connection

                Dim dConex As ConexStructure.ConexionBaseDatos = DesencriptarDatos(conex)

                ConexionString = "Provider=MSOLEDBSQL;"
                ConexionString += "Data Source=" & dConex.IP & "," & dConex.Puerto
                ConexionString += ";"
                ConexionString += "Initial Catalog=" & dConex.NombreBase & ";"
                ConexionString += "User Id=" & dConex.Usuario & " ;"
                ConexionString += "Password=" & dConex.Pass & "; "
                'Con cifrado de certificado
                If dConex.ConexEncrip Then
                    ConexionString += "Encrypt=yes;"
                End If


                ConexionAdo.ConnectionString = ConexionString

                ConexionAdo.Open()
                ErrNumber = 0
                ErrDefinicion = ""

                Return True

            Catch ex As Exception
                'Para todos los errores posibles
                ErrDefinicion = "No se conecto por: " & ex.Message

                ErrNumber = 1
                DataLoggable = ReturnConexionParts(ConexionString)

                Logging.AddLog(LoggingInfo.TiposLOG.ERR, "Error de conexion con la base de datos: " & ex.Message, 0, "Conexion String: " & ArmarConexionStringPrivada(DataLoggable), NombreModulo)


                Return False
            End Try
            'Chequeo de conexion y obtencion de los strings necesario me dice si está correctamente conectado
        End If

ConnError:     'Error handler 
        ErrDefinicion = "No se conecto por: ErrorForzado"
        ErrNumber = 1
        Return False
    End Function

    ''' <summary>
    ''' Converts ConectarTest's Object result to Boolean for callers.
    ''' </summary>
    Public Function TestConexion(Conexion As ConexStructure.ConexionBaseDatos) As Boolean
        Return ConectarTest(Conexion)
    End Function

    ''' <summary>
    ''' No member resets this flag, so from here on the instance cannot open its Access connection.
    ''' </summary>
    Public Sub ForzarError()
        _ErrorForzado = True
    End Sub

    Public ReadOnly Property GetErrorDetail As String
        Get
            Return ErrDefinicion
        End Get
    End Property

    ''' <summary>
    ''' Clears only the text; GetErrNumber keeps its last value until the next connection attempt.
    ''' </summary>
    Public Sub errClear()
        ErrDefinicion = ""
    End Sub

    ''' <summary>
    ''' Returns the next ID as the highest ID plus one. It returns -1 if the connection fails. An
    ''' empty table gives 1: reading the missing first row throws, id stays 0, and the Finally adds
    ''' 1. A table whose top ID is 42 gives 43. Tabla is concatenated into the SELECT, so it must be
    ''' a plain table name. The method reconnects, replacing any connection the caller opened
    ''' earlier.
    ''' </summary>
    Public Function NuevoID(ByVal Tabla As String) As Integer
        Dim id As Integer
        id = -1
        If Not Conectar() Then Return id
        id = 0
        Try
            strsql = "Select TOP 1 ID from " & Tabla & " order by ID desc"
            objrs.Open(strsql, ConexionAdo)
            id = ((objrs.Fields(0).Value()).ToString)
            objrs.Close()
        Catch errId As Exception

        Finally
            ' The Finally runs on both paths, so the increment applies whether or not the read
            ' succeeded. The second Close is wrapped because after a successful read the recordset
            ' is already closed.
            id += 1
            Try
                objrs.Close()
            Catch errtc As Exception

            End Try
        End Try
        Return id
    End Function

    ''' <summary>
    ''' For SQL Server it returns at once. For Access it busy-waits segundos seconds, measured in
    ''' milliseconds from Stopwatch ticks, calling DoEvents so the window keeps repainting; segundos
    ''' = 2 sets the deadline 2000 ms after the start. It returns True in both cases.
    ''' </summary>
    Function controlTc(ByVal segundos As Integer) As Boolean
        If DataConexionSQL.tipoConexion = ConexStructure.TiposConexion.SqlExpress Then

            Return True

        End If

        Dim Temp As Long
        Dim Temp2 As Long
        Temp = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
        Temp2 = Temp + (segundos * 1000)

        Do While Temp2 > Temp
            Temp = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
            Application.DoEvents()

        Loop

        Return True

    End Function
    ''' <summary>
    ''' Result codes in Login.id: -3 when the connection fails, and -2 when usuarios has no row with
    ''' habilitado = 1. It is -1 when no row matches the user and password; otherwise it is the
    ''' user's ID, with names, sector and level filled. The function value starts as Nothing, so
    ''' fields not set here keep their defaults.
    ''' </summary>
    Public Function Login(ByVal Datos As AdminStructures.DatosLogin) As AdminStructures.DatosUsuario

        Dim nUsers As Integer
        Login = Nothing

        strsql = ""

        If Not Conectar() Then
            Login.id = -3
            Exit Function
        End If

        strsql = "Select count(ID) from usuarios where habilitado = 1"
        objrs.Open(strsql, ConexionAdo)

        ' COUNT always returns one row, so Fields(0) exists even for an empty table.
        nUsers = Int((objrs.Fields(0).Value()).ToString)

        If nUsers = 0 Then
            Login.id = -2
            objrs.Close()
            Exit Function
        Else
            objrs.Close()
        End If

        ' User and password are compared exactly as stored, after quote doubling. Only the first
        ' matching row is read.
        strsql = "Select id, nombres, apellido, sector, nivel from usuarios where usuario = '" & TextoSql(Datos.usr) & "' and pass = '" & TextoSql(Datos.pass) & "'"
        objrs.Open(strsql, ConexionAdo)

        If Not objrs.EOF Then
            Login.id = ((objrs.Fields(0).Value()).ToString)
            Login.Nombre = (objrs.Fields(1).Value()).ToString
            Login.Apellido = (objrs.Fields(2).Value()).ToString
            Login.Sector = ((objrs.Fields(3).Value()).ToString)
            Login.nivel = ((objrs.Fields(4).Value()).ToString)
            Login.datosLogon.usr = Datos.usr
        Else
            Login.id = -1
        End If

        objrs.Close()

    End Function

    ''' <summary>
    ''' Writes the password in usuario.datosLogon.pass for usuario.id. It returns True unless
    ''' executing the UPDATE raises an exception.
    ''' </summary>
    Public Function CambiarPass(ByVal usuario As AdminStructures.DatosUsuario) As Boolean
        If Not Conectar() Then
            Try
                objrs.Close()
                Return False


            Catch ex As Exception

            End Try

        End If


        Dim stsql As String
        stsql = "update usuarios set pass = '" & TextoSql(usuario.datosLogon.pass) & "' where id = " & usuario.id
        Try
            ' Opening the recordset with an UPDATE executes it without returning rows, so objrs is
            ' not left holding data.
            objrs.Open(stsql, ConexionAdo)
        Catch e As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns every sector, disabled ones included, ordered by name descending, or an empty list
    ''' when the connection fails.
    ''' </summary>
    Public Function CargarListadoAreas() As List(Of AdminStructures.Sector)
        Dim sector As AdminStructures.Sector = Nothing
        Dim ListADO As New List(Of AdminStructures.Sector)
        Dim stsql As String
        If Not Conectar() Then
            Try
                objrs.Close()
            Catch ex As Exception

            End Try
            Return ListADO
        End If
        stsql = "Select id, Sector, habilitado from sectores order by sector desc"
        objrs.Open(stsql, ConexionAdo)

        ' sector is reused for every row; each pass overwrites all three fields before Add.
        While objrs.EOF = False
            sector.id = (objrs.Fields(0).Value()).ToString
            sector.Nombre = (objrs.Fields(1).Value()).ToString
            sector.habilitado = (objrs.Fields(2).Value()).ToString
            ListADO.Add(sector)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return ListADO

    End Function

    ''' <summary>
    ''' Deletes all permission rows of level id, then on Access waits one second before returning
    ''' True. Exceptions from the DELETE reach the caller.
    ''' </summary>
    Public Function borrar_permiso_nivel(ByVal id As Integer) As Boolean
        If Not Conectar() Then
            Try
                objrs.Close()

            Catch ex As Exception

            End Try
            Return False
        End If
        Dim comando As String = "Delete from permisos where idnivel = " & id
        objrs.Open(comando, ConexionAdo)
        controlTc(1)
        Return True

    End Function

    ''' <summary>
    ''' Saves a level and its permissions. For an existing level (id &gt; 0) all its permission rows
    ''' are deleted and written again. For a new level an ID is taken from niveles first, so
    ''' permissions can reference it before the niveles row exists. Returns False if any permission
    ''' insert failed, but the niveles write still runs and its exceptions are not caught.
    ''' </summary>
    Public Function GuardarNivel(ByVal Nivel As AdminStructures.nivel) As Boolean
        Dim idn As Integer
        If Nivel.id > 0 Then
            'Borro todos los permisos
            borrar_permiso_nivel(Nivel.id)
            idn = Nivel.id
        Else
            idn = NuevoID("niveles")
        End If


        Dim strs As String = ""
        Dim guardado As Boolean = True
        ' Permission IDs come from one NuevoID call and are then incremented locally per row. With
        ' a top ID of 10 and three permissions, rows 11, 12 and 13 are written. The increment
        ' happens before the insert, so a failed insert still uses up its number.
        Dim idP As Integer = NuevoID("permisos")
        For Each permiso In Nivel.permisos
            Try
                ' Reconnects for each row without checking the result. A failed connection
                ' surfaces as an exception from Open, which clears guardado.
                Conectar()
                Dim tipoPermiso As Integer = Int(permiso)

                strs = "Insert into permisos (id, idnivel, tipo_permiso) values (" & idP & ", " & idn & ", " & tipoPermiso & ")"

                idP += 1
                objrs.Open(strs, ConexionAdo)
                ' On Access each permission insert is followed by a two-second wait.
                controlTc(2)

            Catch ex As Exception
                guardado = False

            End Try
        Next


        Dim tipo As Integer = Nivel.Tipousuario
        ' Uses the same id test as the top of the method, so a new level is inserted with idn, the
        ' ID its permissions already reference.
        If Nivel.id <= 0 Then
            strs = "Insert into niveles(id, nombre, tipousuario, habilitado) values (" & idn & ", '" & TextoSql(Nivel.nombre) & "', " & tipo & ", " & Nivel.habilitado & ");"
            Conectar()
            objrs.Open(strs, ConexionAdo)

        Else
            strs = "Update niveles set nombre = '" & TextoSql(Nivel.nombre) & "', tipousuario = " & tipo & ", habilitado = " & Nivel.habilitado & " where id = " & Nivel.id & ";"
            Conectar()
            objrs.Open(strs, ConexionAdo)

        End If
        Return guardado

    End Function

    ''' <summary>
    ''' Always inserts a new enabled sector (habilitado 1) with the next ID. It returns False only
    ''' when the second connection fails.
    ''' </summary>
    Public Function GuardarSector(ByVal Nombre As String) As Boolean
        Dim IdSec = NuevoID("sectores")

        Dim strs As String = ""

        strs = "Insert into sectores(id, Sector, habilitado) values (" & IdSec & ", '" & TextoSql(Nombre) & "', 1);"
        If Not Conectar() Then Return False

        objrs.Open(strs, ConexionAdo)
        controlTc(1)
        Return True

    End Function

    ''' <summary>
    ''' Runs in two phases because objrs is shared. All niveles rows are read and the recordset
    ''' closed first; then each level's permissions are loaded with their own query. Levels are
    ''' ordered by tipousuario and each level's permissions by tipo_permiso.
    ''' </summary>
    Public Function CargarNiveles() As List(Of AdminStructures.nivel)

        If Not Conectar() Then Return New List(Of AdminStructures.nivel)

        Dim nivel As AdminStructures.nivel
        Dim lista As New List(Of AdminStructures.nivel)
        nivel.permisos = New List(Of AdminStructures.Permiso)
        strsql = "select id, nombre, tipousuario, habilitado from niveles order by tipousuario asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return lista

        objrs.MoveFirst()

        While objrs.EOF = False
            ' Resetting to Nothing clears every field, permisos included, before the row's values
            ' are filled.
            nivel = Nothing
            nivel.id = (objrs.Fields(0).Value()).ToString
            nivel.nombre = (objrs.Fields(1).Value()).ToString
            nivel.Tipousuario = Int((objrs.Fields(2).Value()).ToString)
            nivel.habilitado = Int((objrs.Fields(3).Value()).ToString)
            lista.Add(nivel)
            objrs.MoveNext()
        End While

        objrs.Close()

        Dim listaCompleta As New List(Of AdminStructures.nivel)
        For Each elem As AdminStructures.nivel In lista
            Dim ListadoPermisos As New List(Of AdminStructures.Permiso)
            Dim PermisoSeleccionado As AdminStructures.Permiso = Nothing
            strsql = "select id, tipo_permiso from permisos where idnivel = " & elem.id & " order by tipo_permiso asc"
            objrs.Open(strsql, ConexionAdo)
            If objrs.EOF Then
            Else
                objrs.MoveFirst()
                While objrs.EOF = False
                    ' Each permission value is built from the tipo_permiso column converted with
                    ' Int.
                    PermisoSeleccionado = Int((objrs.Fields(1).Value()).ToString)
                    ListadoPermisos.Add(PermisoSeleccionado)
                    objrs.MoveNext()
                End While
            End If

            objrs.Close()
            elem.permisos = ListadoPermisos
            listaCompleta.Add(elem)
        Next

        Return listaCompleta

    End Function

    ''' <summary>
    ''' Lists all users ordered by level, with ID, login name, names, level and sector. Passwords
    ''' are not selected, so datosLogon.pass keeps its default in the results.
    ''' </summary>
    Public Function CargarDatosUsuarios() As List(Of AdminStructures.DatosUsuario)

        Dim lista As New List(Of AdminStructures.DatosUsuario)
        Dim UsuarioActual As AdminStructures.DatosUsuario = Nothing
        If Not Conectar() Then Return lista

        strsql = "select id, usuario, nombres, apellido, nivel, sector from usuarios order by nivel asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return lista

        objrs.MoveFirst()

        While objrs.EOF = False
            UsuarioActual = Nothing
            UsuarioActual.id = Int((objrs.Fields(0).Value()).ToString)
            UsuarioActual.datosLogon.usr = (objrs.Fields(1).Value()).ToString
            UsuarioActual.Nombre = (objrs.Fields(2).Value()).ToString
            UsuarioActual.Apellido = (objrs.Fields(3).Value()).ToString
            UsuarioActual.nivel = Int((objrs.Fields(4).Value()).ToString)
            UsuarioActual.Sector = Int((objrs.Fields(5).Value()).ToString)
            lista.Add(UsuarioActual)
            objrs.MoveNext()
        End While

        objrs.Close()

        Return lista

    End Function

    ''' <summary>
    ''' Inserts when dataus.id &lt;= 0 and updates otherwise. An insert returns False if a row with
    ''' the same login name and an ID above 0 already exists; the new ID is fetched before that
    ''' check but used only if the insert runs. On update, ResetPass = 0 rewrites every field
    ''' including the password; any other value writes only the password.
    ''' </summary>
    Public Function GuardarNuevoUsuario(ByVal dataus As AdminStructures.DatosUsuario) As Boolean
        Dim idZ As Integer
        ' This local strsql hides the class field of the same name, so the field keeps the text of
        ' an earlier statement.
        Dim strsql As String
        If dataus.id <= 0 Then
            idZ = NuevoID("usuarios")
            strsql = "Select ID from usuarios where usuario = '" & TextoSql(dataus.datosLogon.usr) & "'"

            If Not Conectar() Then Return False

            objrs.Open(strsql, ConexionAdo)
            If Not objrs.EOF Then
                Dim existe As Integer
                existe = Int((objrs.Fields(0).Value()).ToString)
                If existe > 0 Then
                    objrs.Close()
                    Return False
                End If

            End If
            objrs.Close()

            strsql = "Insert into usuarios(id, usuario, pass, nivel, nombres, apellido, sector, habilitado) values (" & idZ & ", '" & TextoSql(dataus.datosLogon.usr) & "',  '" & TextoSql(dataus.datosLogon.pass) & "', " & dataus.nivel & ", '" & TextoSql(dataus.Nombre) & "', '" & TextoSql(dataus.Apellido) & "', " & dataus.Sector & ", " & dataus.habilitado & ");"
            If Not Conectar() Then Return False

            objrs.Open(strsql, ConexionAdo)
            controlTc(1)

            Return True

        Else
            strsql = ""
            If dataus.datosLogon.ResetPass = 0 Then
                strsql = "Update usuarios set usuario= '" & TextoSql(dataus.datosLogon.usr) & "', pass = '" & TextoSql(dataus.datosLogon.pass) & "', nivel = " & dataus.nivel & ", nombres = '" & TextoSql(dataus.Nombre) & "', apellido = '" & TextoSql(dataus.Apellido) & "', sector = " & dataus.Sector & ", habilitado = " & dataus.habilitado & " where id = " & dataus.id & ";"
                If Not Conectar() Then Return False

                objrs.Open(strsql, ConexionAdo)
                controlTc(1)

                Return True
            Else
                strsql = "Update usuarios set  pass = '" & TextoSql(dataus.datosLogon.pass) & "' where id = " & dataus.id & ";"
                If Not Conectar() Then Return False

                objrs.Open(strsql, ConexionAdo)


                Return True
            End If

        End If

    End Function

    ''' <summary>
    ''' Inserts when pagina.ID &lt;= 0, using the next ID from Paginas, and updates by ID otherwise.
    ''' Returns True after the statement runs and False when the connection fails.
    ''' </summary>
    Public Function AgregarPaginaWeb(pagina As ConexStructure.PaginaWeb) As Boolean
        If pagina.ID <= 0 Then

            Dim ID As Integer
            ID = NuevoID("Paginas")
            Dim strs As String = ""

            strs = "Insert into Paginas(ID, Nombre, Web) values (" & ID & ", '" & TextoSql(pagina.Nombre) & "',  '" & TextoSql(pagina.Web) & "');"
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        Else
            Dim strs As String = ""
            strs = "Update Paginas set Nombre = '" & TextoSql(pagina.Nombre) & "', Web = '" & TextoSql(pagina.Web) & "' where ID = " & pagina.ID & ";"
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        End If
    End Function

    ''' <summary>
    ''' All pages ordered by ID; an empty list when the connection fails or the table is empty.
    ''' </summary>
    Public Function CargarPaginasWeb() As List(Of ConexStructure.PaginaWeb)
        If Not Conectar() Then Return New List(Of ConexStructure.PaginaWeb)

        Dim strsql As String = "Select ID, Nombre, Web from Paginas order by ID asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of ConexStructure.PaginaWeb)

        objrs.MoveFirst()
        Dim lista As New List(Of ConexStructure.PaginaWeb)
        Dim colocar As ConexStructure.PaginaWeb
        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Nombre = (objrs.Fields(1).Value()).ToString
            colocar.Web = (objrs.Fields(2).Value()).ToString

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista

    End Function

    ''' <summary>
    ''' Status codes: 500 when the first connection fails, 501 when computing the ID or running the
    ''' insert throws, and 0 on success. NuevoID reconnects internally, and Open reads ConexionAdo
    ''' afresh, so the insert uses that newer connection.
    ''' </summary>
    Public Function AgregarPath(Path As ConexStructure.PathSistema) As Integer
        If Not Conectar() Then Return 500
        Dim idP As Integer
        Dim strs As String
        Try

            idP = NuevoID("PathsSistemas")
            strs = "insert into PathsSistemas (ID, TipoSistema, Path, Ejecutable, ini) Values (" & idP & ", " & Path.Tipo & ", '" & TextoSql(Path.Nombre) & "', '" & TextoSql(Path.ArchivoExe) & "', '" & TextoSql(Path.ArchivoIni) & "');"

            objrs.Open(strs, ConexionAdo)

            controlTc(1)
        Catch ex As Exception
            Return 501
        End Try


        Return 0
    End Function

    ''' <summary>
    ''' Paths ordered by Path descending. colocar is not reset per row, but every field is
    ''' reassigned before Add.
    ''' </summary>
    Public Function CargarPaths() As List(Of ConexStructure.PathSistema)
        If Not Conectar() Then Return New List(Of ConexStructure.PathSistema)

        Dim strsql As String = "Select ID, TipoSistema, Path, Ejecutable, Ini from PathsSistemas order by Path desc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of ConexStructure.PathSistema)

        objrs.MoveFirst()
        Dim lista As New List(Of ConexStructure.PathSistema)
        Dim colocar As ConexStructure.PathSistema
        While objrs.EOF = False
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Tipo = Int((objrs.Fields(1).Value()).ToString)
            colocar.Nombre = (objrs.Fields(2).Value()).ToString
            colocar.ArchivoExe = (objrs.Fields(3).Value()).ToString
            colocar.ArchivoIni = (objrs.Fields(4).Value()).ToString

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista

    End Function

    ''' <summary>
    ''' Types ordered by ID descending, with IniSistema converted by Int into IdIni.
    ''' </summary>
    Public Function CargarTiposSistema() As List(Of ConexStructure.TipoSistema)
        If Not Conectar() Then Return New List(Of ConexStructure.TipoSistema)

        Dim strsql As String = "Select ID, Nombre, IniSistema from TiposSistema order by ID desc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of ConexStructure.TipoSistema)

        objrs.MoveFirst()
        Dim lista As New List(Of ConexStructure.TipoSistema)
        Dim colocar As ConexStructure.TipoSistema
        While objrs.EOF = False
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Nombre = (objrs.Fields(1).Value()).ToString
            colocar.IdIni = Int((objrs.Fields(2).Value()).ToString)

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista
    End Function

    ''' <summary>
    ''' Web is concatenated without quotes, so it must hold a number; Nombre and FolioDescarga are
    ''' quoted text. Inserts for ID &lt;= 0 and updates otherwise.
    ''' </summary>
    Public Function AgregarPaginaDescarga(pagina As ConexStructure.PaginaDescarga) As Boolean
        If pagina.ID <= 0 Then

            Dim ID As Integer
            ID = NuevoID("Descargas")
            Dim strs As String = ""

            strs = "Insert into Descargas(ID, Web, Nombre, FolioDescarga) values (" & ID & ", " & pagina.Web & ",  '" & TextoSql(pagina.Nombre) & "', '" & TextoSql(pagina.FolioDescarga) & "' );"
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        Else
            Dim strs As String = ""
            strs = "Update Descargas set Nombre = '" & TextoSql(pagina.Nombre) & "', Web = " & pagina.Web & ", FolioDescarga = '" & TextoSql(pagina.FolioDescarga) & "'  where ID = " & pagina.ID & ";"
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Web is read back with Int, matching the unquoted number AgregarPaginaDescarga stores.
    ''' </summary>
    Public Function CargarPaginasDescarga() As List(Of ConexStructure.PaginaDescarga)
        If Not Conectar() Then Return New List(Of ConexStructure.PaginaDescarga)

        Dim strsql As String = "Select ID, Nombre, Web, FolioDescarga from Descargas order by ID asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of ConexStructure.PaginaDescarga)

        objrs.MoveFirst()
        Dim lista As New List(Of ConexStructure.PaginaDescarga)
        Dim colocar As ConexStructure.PaginaDescarga
        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)

            colocar.Nombre = (objrs.Fields(1).Value()).ToString
            colocar.Web = Int((objrs.Fields(2).Value()).ToString)
            colocar.FolioDescarga = (objrs.Fields(3).Value()).ToString
            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista

    End Function

    ''' <summary>
    ''' Stores name, default database, host, port, user, ping and enabled flag. Puerto, ping and
    ''' Habilitada are concatenated unquoted as numbers.
    ''' </summary>
    Public Function GuardarNuevoODBC(DataODBC As ConexStructure.ODBCConexion) As Boolean
        If DataODBC.ID <= 0 Then

            Dim ID As Integer
            ID = NuevoID("ODBC")
            Dim strs As String = ""

            strs = "Insert into ODBC(ID, Nombre, Base, IPDns, Puerto, Usuario, Ping, Habilitado) values (" & ID & ", '" & TextoSql(DataODBC.Nombre) & "',  '" & TextoSql(DataODBC.BASEDefecto) & "', '" & TextoSql(DataODBC.IPDns) & "', " & DataODBC.Puerto & ", '" & TextoSql(DataODBC.Usuario) & "', " & DataODBC.ping & ", " & DataODBC.Habilitada & ");"
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        Else
            Dim strs As String = ""
            strs = "Update ODBC set Nombre = '" & TextoSql(DataODBC.Nombre) & "', Base ='" & TextoSql(DataODBC.BASEDefecto) & "', IPDns ='" & TextoSql(DataODBC.IPDns) & "', Puerto =" & DataODBC.Puerto & ", Usuario ='" & TextoSql(DataODBC.Usuario) & "', Ping =" & DataODBC.ping & ", Habilitado =" & DataODBC.Habilitada & " where ID = " & DataODBC.ID
            If Not Conectar() Then Return False

            objrs.Open(strs, ConexionAdo)
            controlTc(1)
            Return True
        End If

    End Function

    ''' <summary>
    ''' Rows in ID order, with numeric columns converted by Int; a non-numeric value in one of them
    ''' throws.
    ''' </summary>
    Public Function CargarODBCs() As List(Of ConexStructure.ODBCConexion)
        If Not Conectar() Then Return New List(Of ConexStructure.ODBCConexion)

        Dim strsql As String = "Select ID, Nombre, Base, IPDns, Puerto, Usuario, Ping, Habilitado from ODBC order by ID asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close : Return New List(Of ConexStructure.ODBCConexion)

        objrs.MoveFirst()
        Dim lista As New List(Of ConexStructure.ODBCConexion)
        Dim colocar As ConexStructure.ODBCConexion
        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Nombre = (objrs.Fields(1).Value()).ToString
            colocar.BASEDefecto = (objrs.Fields(2).Value()).ToString
            colocar.IPDns = (objrs.Fields(3).Value()).ToString
            colocar.Puerto = Int((objrs.Fields(4).Value()).ToString)
            colocar.Usuario = (objrs.Fields(5).Value()).ToString
            colocar.ping = Int((objrs.Fields(6).Value()).ToString)
            colocar.Habilitada = Int((objrs.Fields(7).Value()).ToString)

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista

    End Function

    ''' <summary>
    ''' No return type is declared, so True and False come back as Object. ColorBoton is stored as
    ''' text "A,R,G,B," with a trailing comma, so ARGB 255,0,128,64 is stored as "255,0,128,64,".
    ''' </summary>
    Public Function AgregarSistema(ByVal sistema As AgenStructures.Sistema)
        If sistema.ID <= 0 Then
            Dim ID As Integer
            ID = NuevoID("Sistemas")
            Dim ColorBot As String = sistema.ColorBoton.A & "," & sistema.ColorBoton.R & "," & sistema.ColorBoton.G & "," & sistema.ColorBoton.B & ","

            strsql = "Insert into Sistemas (ID, Nombre, EmpresaPath, ColorBoton, ODBC1, ODBC2, TipoSistema, WebDescarga, PathSistema, Habilitado, OrdenSistema) Values (" & ID & ", '" & TextoSql(sistema.Nombre) & "', '" & TextoSql(sistema.EmpresaPath) & "', '" & ColorBot & "', " & sistema.CBODBC1 & ", " & sistema.CBODBC2 & ", " & sistema.TipoSistema & ", " & sistema.WebDescarga & ", '" & TextoSql(sistema.PathSistema) & "', " & sistema.Habilitado & ", " & sistema.Orden_Carga & ");"
            If Not Conectar() Then Return False

            objrs.Open(strsql, ConexionAdo)
            controlTc(1)
            Return True

        Else
            Dim strUpdate As String = ""
            Dim ColorBot As String = sistema.ColorBoton.A & "," & sistema.ColorBoton.R & "," & sistema.ColorBoton.G & "," & sistema.ColorBoton.B & ","
            strUpdate = "UPDATE Sistemas SET "
            strUpdate += " Nombre = '" & TextoSql(sistema.Nombre) & "', "
            strUpdate += "EmpresaPath = '" & TextoSql(sistema.EmpresaPath) & "', "
            strUpdate += "ColorBoton = '" & ColorBot & "', "
            strUpdate += "ODBC1 = " & sistema.CBODBC1 & ", "
            strUpdate += "ODBC2 = " & sistema.CBODBC2 & ", "
            strUpdate += "TipoSistema = " & sistema.TipoSistema & ", "
            strUpdate += "WebDescarga = " & sistema.WebDescarga & ", "
            strUpdate += "PathSistema = '" & TextoSql(sistema.PathSistema) & "', "
            strUpdate += "Habilitado = " & sistema.Habilitado & ", "
            strUpdate += "OrdenSistema = " & sistema.Orden_Carga & " "
            strUpdate += "WHERE ID = " & sistema.ID
            ' Debug.Print is compiled only into DEBUG builds, so release builds do not echo the
            ' statement.
            Debug.Print(strUpdate)
            If Not Conectar() Then Return False

            objrs.Open(strUpdate, ConexionAdo)
            controlTc(1)
            Return True

        End If

    End Function


    ''' <summary>
    ''' Systems ordered by OrdenSistema, then ID.
    ''' </summary>
    Public Function CargarSistemas() As List(Of AgenStructures.Sistema)

        If Not Conectar() Then Return New List(Of AgenStructures.Sistema)


        Dim strsql As String = "Select ID, Nombre, EmpresaPath, ColorBoton, ODBC1, ODBC2, TipoSistema, WebDescarga, PathSistema, Habilitado, OrdenSistema from Sistemas order by OrdenSistema, ID asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of AgenStructures.Sistema)

        objrs.MoveFirst()
        Dim lista As New List(Of AgenStructures.Sistema)
        Dim colocar As AgenStructures.Sistema
        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Nombre = (objrs.Fields(1).Value()).ToString
            colocar.EmpresaPath = (objrs.Fields(2).Value()).ToString
            ' Splitting the stored "A,R,G,B," text gives five parts, the last one empty. Only
            ' indices 0 to 3 are read, so "255,0,128,64," gives A 255, R 0, G 128 and B 64.
            Dim colorBot As Object = Split((objrs.Fields(3).Value()).ToString, ",")
            colocar.ColorBoton.A = colorBot(0)
            colocar.ColorBoton.R = colorBot(1)
            colocar.ColorBoton.G = colorBot(2)
            colocar.ColorBoton.B = colorBot(3)
            colocar.CBODBC1 = Int((objrs.Fields(4).Value()).ToString)
            colocar.CBODBC2 = Int((objrs.Fields(5).Value()).ToString)
            colocar.TipoSistema = Int((objrs.Fields(6).Value()).ToString)
            colocar.WebDescarga = (objrs.Fields(7).Value()).ToString
            colocar.PathSistema = (objrs.Fields(8).Value()).ToString
            colocar.Habilitado = Int((objrs.Fields(9).Value()).ToString)
            ' If OrdenSistema cannot be converted, the assignment is skipped and Orden_Carga keeps
            ' the value left by the reset at the top of the loop. On Error GoTo 0 then restores
            ' normal error raising for the next rows.
            On Error Resume Next
            colocar.Orden_Carga = Int((objrs.Fields(10).Value()).ToString)
            On Error GoTo 0

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista

    End Function

    ''' <summary>
    ''' Returns the new ID after an insert, 0 after an update, and -1 when the connection fails. A
    ''' positive result therefore means a row was inserted.
    ''' </summary>
    Public Function AgregarAgencia(Agencia As AgenStructures.Agencia) As Integer
        Dim RetornoID As Integer
        If Agencia.id <= 0 Then

            RetornoID = NuevoID("Agencias")

            strsql = "Insert into Agencias (ID, Nombre, CodPrincipal, CodEnco, CodPlu) Values (" & RetornoID & ", '" & TextoSql(Agencia.Nombre) & "', '" & TextoSql(Agencia.CodAge) & "', '" & TextoSql(Agencia.CodEnco) & "','" & TextoSql(Agencia.CodPlu) & "'  );"

            If Not Conectar() Then Return -1
            objrs.Open(strsql, ConexionAdo)
            controlTc(1)

            Return RetornoID

        Else
            Dim strUpdate As String = ""
            strUpdate = "Update Agencias set  Nombre = '" & TextoSql(Agencia.Nombre) & "', CodPrincipal = '" & TextoSql(Agencia.CodAge) & "', CodEnco = '" & TextoSql(Agencia.CodEnco) & "', CodPlu = '" & TextoSql(Agencia.CodPlu) & "' where ID = " & Agencia.id & ";"
            If Not Conectar() Then Return -1

            objrs.Open(strUpdate, ConexionAdo)
            controlTc(1)

            Return 0

        End If


    End Function

    ''' <summary>
    ''' The contact row shares the agency's ID, and CargarAgencia looks it up by that ID. nueva must
    ''' be True only when AgenciasDatos has no row for this ID yet.
    ''' </summary>
    Public Function AgregarDatosAgencia(ByVal ID As Integer, ByVal Datos As AgenStructures.DatosAgencia, ByVal nueva As Boolean) As Boolean
        If nueva Then
            strsql = "Insert into AgenciasDatos (ID, Telefono, Celular, Encargado, Direccion, Localidad, CP, Provincia, Correo) Values (" & ID & ", '" & TextoSql(Datos.Telefono) & "', '" & TextoSql(Datos.Celular) & "', '" & TextoSql(Datos.Encargado) & "', '" & TextoSql(Datos.Direccion) & "', '" & TextoSql(Datos.Localidad) & "', '" & TextoSql(Datos.CP) & "', '" & TextoSql(Datos.Provincia) & "', '" & TextoSql(Datos.Correo) & "');"

            If Not Conectar() Then Return False
            objrs.Open(strsql, ConexionAdo)
            controlTc(1)
            Return True
        Else

            Dim strsql2 As String = ""
            strsql2 = "Update AgenciasDatos set  Telefono = '" & TextoSql(Datos.Telefono) & "', Celular = '" & TextoSql(Datos.Celular) & "', Encargado = '" & TextoSql(Datos.Encargado) & "', Direccion = '" & TextoSql(Datos.Direccion) & "', Localidad = '" & TextoSql(Datos.Localidad) & "', CP = '" & TextoSql(Datos.CP) & "', Provincia = '" & TextoSql(Datos.Provincia) & "', Correo = '" & TextoSql(Datos.Correo) & "' where ID = " & ID & ";"

            If Not Conectar() Then Return False

            objrs.Open(strsql2, ConexionAdo)
            controlTc(1)
            Return True

        End If
    End Function

    ''' <summary>
    ''' All items are treated as one system. Rows for the first item's IDConfig are deleted, then
    ''' each item is inserted with its own IDConfig. An empty list leaves the table untouched.
    ''' </summary>
    Public Sub GuardarImpresoras(Impresoras As List(Of AgenStructures.ConfigImpresora))
        If Impresoras.Count = 0 Then Exit Sub
        If Not Conectar() Then Exit Sub
        Dim colocar As AgenStructures.ConfigImpresora = Impresoras(0)
        Dim ID As Integer = colocar.IDConfig
        Dim comando As String = "Delete from Impresoras where Sistema = " & ID
        objrs.Open(comando, ConexionAdo)
        For Each item As AgenStructures.ConfigImpresora In Impresoras
            comando = "Insert into Impresoras(Sistema, Empresa, Tipo) Values (" & item.IDConfig & ", '" & TextoSql(item.Empresa) & "', '" & TextoSql(item.TipoImpresion) & "');"
            objrs.Open(comando, ConexionAdo)
            Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Reads agencies ordered by name in two passes: the Agencias rows first, then each agency's
    ''' phone, mobile and manager from AgenciasDatos, reconnecting for each one. Progress for both
    ''' passes is raised through SetProgreso. Agencies without a contact row get empty strings for
    ''' those three fields.
    ''' </summary>
    Public Function CargarAgencias() As List(Of AgenStructures.Agencia)
        If Not Conectar() Then Return New List(Of AgenStructures.Agencia)

        strsql = "Select ID, Nombre, CodPrincipal, CodEnco, CodPlu from Agencias order by Nombre asc"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of AgenStructures.Agencia)

        objrs.MoveFirst()

        Dim cont As New List(Of AgenStructures.Agencia)
        Dim cantidad As Integer = 0
        ' Counts rows by walking the recordset, then MoveFirst rewinds it for the read pass. The
        ' count sets the progress step below.
        While objrs.EOF = False
            cantidad += 1
            objrs.MoveNext()
        End While

        Dim divi As Double
        Dim enviar As Integer
        Dim cuenta As Integer
        Dim cuenta2 As Integer
        If cantidad = 0 Then
        Else
            ' divi is the percentage per row and enviar the number of rows between reports. With
            ' 250 agencies divi is 0.4, and enviar becomes 2, since 2.5 rounds to even when
            ' assigned to Integer. A report fires when cuenta exceeds 2: first at the fourth row
            ' with cuenta2 = 3, giving 1.2 shown as "01%", then every third row.
            divi = 100 / cantidad
            enviar = cantidad / 100
            cuenta = 0
            cuenta2 = 0
        End If

        objrs.MoveFirst()
        While objrs.EOF = False
            Application.DoEvents()
            Dim Agencia As AgenStructures.Agencia = Nothing
            Agencia.id = Int((objrs.Fields(0).Value()).ToString)
            Agencia.Nombre = (objrs.Fields(1).Value()).ToString
            Agencia.CodAge = (objrs.Fields(2).Value()).ToString
            Agencia.CodEnco = (objrs.Fields(3).Value()).ToString
            Agencia.CodPlu = (objrs.Fields(4).Value()).ToString

            cont.Add(Agencia)
            If cuenta > enviar Then
                cuenta = 0
                Dim temp As Double
                temp = cuenta2 * divi
                RaiseEvent SetProgreso(temp.ToString("00") & "%", 1)
            End If
            cuenta += 1
            cuenta2 += 1
            objrs.MoveNext()
        End While

        objrs.Close()
        Dim rett As New List(Of AgenStructures.Agencia)
        ' cuenta2 restarts for the second pass but cuenta does not, so the first report of that
        ' pass can come sooner than enviar rows.
        cuenta2 = 0


        For Each item As AgenStructures.Agencia In cont
            Application.DoEvents()
            ' Reconnects for each agency, which also replaces objrs; the first pass closed its
            ' recordset before this loop.
            Conectar()
            strsql = "Select Telefono, Celular, Encargado from AgenciasDatos where ID = " & item.id
            objrs.Open(strsql, ConexionAdo)

            If cuenta > enviar Then
                cuenta = 0
                Dim temp As Double
                temp = cuenta2 * divi
                RaiseEvent SetProgreso(temp.ToString("00") & "%", 2)
            End If
            cuenta += 1
            cuenta2 += 1

            If objrs.EOF Then
                item.Datos.Celular = ""
                item.Datos.Encargado = ""
                item.Datos.Telefono = ""
                objrs.Close()


                rett.Add(item)

            Else

                item.Datos.Telefono = (objrs.Fields(0).Value()).ToString
                item.Datos.Celular = (objrs.Fields(1).Value()).ToString
                item.Datos.Encargado = (objrs.Fields(2).Value()).ToString
                objrs.Close()
                rett.Add(item)
            End If

        Next
        Return rett
    End Function

    ''' <summary>
    ''' Returns a record with empty system lists. If the connection fails or no agency has this ID,
    ''' only those lists are set and id keeps its default, which ActualizarAgenciaOld reads as "not
    ''' found".
    ''' </summary>
    Public Function CargarAgencia(ByVal id As Integer) As AgenStructures.Agencia
        Dim retorn As New AgenStructures.Agencia
        retorn.sistemas = New List(Of AgenStructures.Sistema)
        retorn.Equipo.sistemas = New List(Of AgenStructures.Sistema)
        If Not Conectar() Then Return retorn

        strsql = "Select ID, Nombre, CodPrincipal, CodEnco, CodPlu from Agencias  where ID = " & id
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return retorn

        objrs.MoveFirst()

        Application.DoEvents()

        retorn.id = Int((objrs.Fields(0).Value()).ToString)
        retorn.Nombre = (objrs.Fields(1).Value()).ToString
        retorn.CodAge = (objrs.Fields(2).Value()).ToString
        retorn.CodPlu = (objrs.Fields(4).Value()).ToString
        retorn.CodEnco = (objrs.Fields(3).Value()).ToString
        objrs.Close()

        Conectar()

        strsql = "Select Telefono, Celular, Encargado, Direccion, Localidad, CP, Provincia, Correo from AgenciasDatos where ID = " & retorn.id
        objrs.Open(strsql, ConexionAdo)
        ' The GoTo skips the field reads but still reaches the Close at salida. Datos then keeps
        ' its default values.
        If objrs.EOF Then GoTo salida


        Application.DoEvents()
        retorn.Datos.Telefono = (objrs.Fields(0).Value()).ToString
        retorn.Datos.Celular = (objrs.Fields(1).Value()).ToString
        retorn.Datos.Encargado = (objrs.Fields(2).Value()).ToString
        retorn.Datos.Direccion = (objrs.Fields(3).Value()).ToString
        retorn.Datos.Localidad = (objrs.Fields(4).Value()).ToString
        retorn.Datos.CP = (objrs.Fields(5).Value()).ToString
        retorn.Datos.Provincia = (objrs.Fields(6).Value()).ToString
        retorn.Datos.Correo = (objrs.Fields(7).Value()).ToString

salida:

        objrs.Close()
        Return retorn

    End Function

    ''' <summary>
    ''' Joins AgenciasSistemas with Sistemas and returns the agency's system codes ordered by each
    ''' system's OrdenSistema. Links whose system has no Sistemas row are left out by the join.
    ''' </summary>
    Public Function CargarSistemasAgencia(Agencia As AgenStructures.Agencia) As List(Of AgenStructures.DatosSistema)
        If Not Conectar() Then Return New List(Of AgenStructures.DatosSistema)

        strsql = "Select AgenciasSistemas.ID, Sistema, CodAgencia, CodEmpresa, CodDefecto from  Sistemas, AgenciasSistemas where AgenciasSistemas.Agencia = " & Agencia.id & " and Sistemas.ID = AgenciasSistemas.Sistema order by Sistemas.OrdenSistema;"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of AgenStructures.DatosSistema)

        objrs.MoveFirst()
        Dim retornamos As New List(Of AgenStructures.DatosSistema)
        Dim colocar As AgenStructures.DatosSistema
        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Sistema = ((objrs.Fields(1).Value()).ToString)
            colocar.CodigoAgencia = (objrs.Fields(2).Value()).ToString
            colocar.CodigoEmpresa = (objrs.Fields(3).Value()).ToString
            colocar.AgenciaDefecto = (objrs.Fields(4).Value()).ToString
            retornamos.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return retornamos

    End Function

    ''' <summary>
    ''' With nuevo True, an existing link for the same agency and system is reused: its ID is taken
    ''' and control falls through to the UPDATE instead of inserting a duplicate. Returns the new ID
    ''' after an insert and the row ID after an update. Returns -1 if the insert connection fails
    ''' and 0 if the update connection fails.
    ''' </summary>
    Public Function AgregarSistemaAgencia(ByVal agencia As Integer, ByVal sistema As AgenStructures.DatosSistema, ByVal nuevo As Boolean) As Integer
        If nuevo Then
            'Verifico que el sistema no exista en la marea
            Dim ret As Integer = ExisteSistemaAgencia(agencia, sistema)
            If ret > -1 Then
                sistema.ID = ret

            Else
                Dim ID As Integer
                ID = NuevoID("AgenciasSistemas")
                strsql = "Insert into AgenciasSistemas (ID, Agencia, Sistema, CodAgencia, CodEmpresa, CodDefecto) Values (" & ID & ", " & agencia & ", " & sistema.Sistema & ", '" & TextoSql(sistema.CodigoAgencia) & "' , '" & TextoSql(sistema.CodigoEmpresa) & "', '" & TextoSql(sistema.AgenciaDefecto) & "');"
                If Not Conectar() Then Return -1

                objrs.Open(strsql, ConexionAdo)
                controlTc(1)
                Return ID
            End If


        End If

        Dim strsql2 As String = ""
        strsql2 = "Update AgenciasSistemas set Sistema = " & sistema.Sistema & ", CodAgencia = '" & TextoSql(sistema.CodigoAgencia) & "', CodEmpresa = '" & TextoSql(sistema.CodigoEmpresa) & "', CodDefecto = '" & TextoSql(sistema.AgenciaDefecto) & "' where ID = " & sistema.ID & ";"

        If Not Conectar() Then Return 0

        objrs.Open(strsql2, ConexionAdo)
        controlTc(1)
        Return sistema.ID

    End Function

    ''' <summary>
    ''' Returns the ID of the first AgenciasSistemas row for this agency and system, or -1 when
    ''' there is none or the connection fails.
    ''' </summary>
    Private Function ExisteSistemaAgencia(ByVal agencia As Integer, ByVal sistema As AgenStructures.DatosSistema) As Integer
        strsql = "Select ID From AgenciasSistemas Where Agencia = " & agencia & " and Sistema = " & sistema.Sistema
        If Not Conectar() Then Return -1
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return -1

        Dim ret As Integer = Int((objrs.Fields(0).Value()).ToString)
        objrs.Close()

        Return ret

    End Function

    ''' <summary>
    ''' An insert returns the new ID, or -1 on connection failure. An update changes only name and
    ''' location, never the owning agency, and returns the same ID, or 0 on connection failure.
    ''' </summary>
    Public Function AgregarEquipoAgencia(ByVal equipo As AgenStructures.EquipoAgencia) As Integer
        If equipo.ID <= 0 Then
            Dim ID As Integer
            ID = NuevoID("AgenciasEquipos")
            strsql = "Insert into AgenciasEquipos (ID, Agencia, Nombre, Ubicacion) Values (" & ID & ", " & equipo.Agencia & ", '" & TextoSql(equipo.Nombre) & "', '" & TextoSql(equipo.Ubicacion) & "');"
            If Not Conectar() Then Return -1

            objrs.Open(strsql, ConexionAdo)
            controlTc(1)
            Return ID

        Else

            Dim strsql2 As String = ""
            strsql2 = "Update AgenciasEquipos set Nombre = '" & TextoSql(equipo.Nombre) & "', Ubicacion = '" & TextoSql(equipo.Ubicacion) & "' where ID = " & equipo.ID & ";"
            If Not Conectar() Then Return 0

            objrs.Open(strsql2, ConexionAdo)
            controlTc(1)
            Return equipo.ID

        End If

    End Function

    ''' <summary>
    ''' Equipment of one agency, in the order the database returns it. DoEvents after each row keeps
    ''' the window responsive during long reads.
    ''' </summary>
    Public Function CargarEquiposAgencia(ByVal agencia As AgenStructures.Agencia) As List(Of AgenStructures.EquipoAgencia)
        Dim lista As New List(Of AgenStructures.EquipoAgencia)

        If Not Conectar() Then Return New List(Of AgenStructures.EquipoAgencia)

        Dim strsql = "Select ID, Agencia, Nombre, Ubicacion from AgenciasEquipos where Agencia = " & agencia.id
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of AgenStructures.EquipoAgencia)

        objrs.MoveFirst()
        Dim colocar As AgenStructures.EquipoAgencia

        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Agencia = Int((objrs.Fields(1).Value()).ToString)
            colocar.Nombre = (objrs.Fields(2).Value()).ToString
            colocar.Ubicacion = (objrs.Fields(3).Value()).ToString
            lista.Add(colocar)
            objrs.MoveNext()
            Application.DoEvents()
        End While
        objrs.Close()

        Return lista
    End Function

    ''' <summary>
    ''' Systems assigned to one machine of one agency, including each row's NroCarpeta.
    ''' </summary>
    Public Function CargarSistemasEquipoAgencia(ByVal agencia As AgenStructures.Agencia, ByVal equipo As AgenStructures.EquipoAgencia) As List(Of AgenStructures.DatosSistema)

        Dim lista As New List(Of AgenStructures.DatosSistema)
        If Not Conectar() Then Return New List(Of AgenStructures.DatosSistema)

        Dim strsql = "Select ID, Sistema, CodAgencia, CodEmpresa, CodDefecto, NroCarpeta from AgenciasEquiposSistemas where Agencia = " & agencia.id & " and Equipo = " & equipo.ID
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of AgenStructures.DatosSistema)

        objrs.MoveFirst()
        Dim colocar As AgenStructures.DatosSistema

        While objrs.EOF = False
            colocar = Nothing
            colocar.ID = Int((objrs.Fields(0).Value()).ToString)
            colocar.Sistema = Int((objrs.Fields(1).Value()).ToString)
            colocar.CodigoAgencia = (objrs.Fields(2).Value()).ToString
            colocar.CodigoEmpresa = (objrs.Fields(3).Value()).ToString
            colocar.AgenciaDefecto = (objrs.Fields(4).Value()).ToString
            colocar.NroCarpeta = (objrs.Fields(5).Value()).ToString
            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()

        Return lista
    End Function

    ''' <summary>
    ''' NroCarpeta is concatenated unquoted, so it must be numeric. Return codes follow
    ''' AgregarEquipoAgencia: new ID, same ID, -1 or 0.
    ''' </summary>
    Public Function AgregarSistemaEquipoAgencia(ByVal Agencia As AgenStructures.Agencia, ByVal Equipo As AgenStructures.EquipoAgencia, ByVal Sistema As AgenStructures.DatosSistema) As Integer

        If Sistema.ID <= 0 Then
            Dim ID As Integer
            ID = NuevoID("AgenciasEquiposSistemas")
            strsql = "Insert into AgenciasEquiposSistemas (ID, Agencia, Equipo, Sistema, CodAgencia, CodEmpresa, CodDefecto, NroCarpeta) values (" & ID & ", " & Agencia.id & ", " & Equipo.ID & ", " & Sistema.Sistema & ", '" & TextoSql(Sistema.CodigoAgencia) & "', '" & TextoSql(Sistema.CodigoEmpresa) & "', '" & TextoSql(Sistema.AgenciaDefecto) & "', " & Sistema.NroCarpeta & ");"
            If Not Conectar() Then Return -1

            objrs.Open(strsql, ConexionAdo)
            controlTc(1)
            Return ID

        Else

            Dim strsql2 As String = ""
            strsql2 = "Update AgenciasEquiposSistemas set Sistema = " & Sistema.Sistema & ", CodAgencia = '" & TextoSql(Sistema.CodigoAgencia) & "', CodEmpresa = '" & TextoSql(Sistema.CodigoEmpresa) & "', CodDefecto = '" & TextoSql(Sistema.AgenciaDefecto) & "', NroCarpeta = " & Sistema.NroCarpeta & " where ID = " & Sistema.ID & ";"
            If Not Conectar() Then Return 0

            objrs.Open(strsql2, ConexionAdo)
            controlTc(1)
            Return Sistema.ID

        End If

    End Function
    ''' <summary>
    ''' Same insert-or-update pattern as AgregarEquipoAgencia, with IdIni stored as an unquoted
    ''' number.
    ''' </summary>
    Public Function AgregarTipoSistema(ByVal tipo As ConexStructure.TipoSistema) As Integer
        If tipo.ID <= 0 Then
            Dim ID As Integer
            ID = NuevoID("TiposSistema")
            strsql = "Insert into TiposSistema (ID, Nombre, IniSistema) Values (" & ID & ", '" & TextoSql(tipo.Nombre) & "', " & tipo.IdIni & ");"
            If Not Conectar() Then Return -1

            objrs.Open(strsql, ConexionAdo)
            controlTc(1)
            Return ID

        Else

            Dim strsql2 As String = ""
            strsql2 = "Update TiposSistema set Nombre = '" & TextoSql(tipo.Nombre) & "', IniSistema = " & tipo.IdIni & " where ID = " & tipo.ID & ";"

            If Not Conectar() Then Return 0

            objrs.Open(strsql2, ConexionAdo)
            controlTc(1)
            Return tipo.ID

        End If
    End Function

    ''' <summary>
    ''' Only marks the settings inactive; tipoConexion and the other fields keep their defaults
    ''' until a setter runs.
    ''' </summary>
    Public Sub New()
        DataConexionSQL.Activa = False
    End Sub

    'Funciones según de cada aplicación

    Public Function GetInstallerVersion() As ArchivStructures.Versiones
        Dim strsql As String
        Dim res As ArchivStructures.Versiones = Nothing
        ' Reads the row with the lowest ID. All fields keep their defaults when the connection
        ' fails or the table is empty.
        strsql = "Select TOP 1 MinVersion, CurrVersion, CurrInstVersion, WebCommanderPath, WebInstallerPath from CommanderVersion order by ID asc"
        If Not Conectar() Then Return res

        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return res
        objrs.MoveFirst()
        res.MinVersion = ((objrs.Fields(0).Value()).ToString)
        res.VersionActual = ((objrs.Fields(1).Value()).ToString)
        res.InstallerVersion = ((objrs.Fields(2).Value()).ToString)
        res.WebCommanderPath = ((objrs.Fields(3).Value()).ToString)
        res.WebInstallerPath = ((objrs.Fields(4).Value()).ToString)
        objrs.Close()

        Return res

    End Function
    Public Sub SetInstallerVersion(versiones As ArchivStructures.Versiones)
        Dim strsql As String
        ' Updates only the row with ID 0. GetInstallerVersion reads these values back only when
        ' that row has the lowest ID in the table.
        strsql = "Update CommanderVersion set MinVersion = '" & TextoSql(versiones.MinVersion) & "', CurrVersion = '" & TextoSql(versiones.VersionActual) & "', CurrInstVersion = '" & TextoSql(versiones.InstallerVersion) & "', WebCommanderPath= '" & TextoSql(versiones.WebCommanderPath) & "', WebInstallerPath= '" & TextoSql(versiones.WebInstallerPath) & "' where ID = 0"
        If Not Conectar() Then Exit Sub

        objrs.Open(strsql, ConexionAdo)

    End Sub

    'Funciones para actualizar todo el Commander
    Public Sub ActualizarAgenciaOld(datos As OldStructures.Sistemas)
        'Primera comprobacion. existe la sucursal en la base de datos 

        Dim elem As AgenStructures.Agencia
        ' CargarAgencia leaves id at its default when the agency is absent. The insert below then
        ' uses the imported Indice itself as the agency ID instead of NuevoID, keeping IDs from
        ' the imported data.
        elem = CargarAgencia(datos.Indice)
        If elem.id = 0 Then
            'No Existe
            strsql = "Insert into Agencias (ID, Nombre, CodPrincipal, CodEnco, CodPlu) Values (" & datos.Indice & ", '" & TextoSql(datos.NombreAge) & "', '" & TextoSql(datos.CodPrinc) & "', '" & TextoSql(datos.CodEnco) & "', '" & TextoSql(datos.CodPlu) & "');"

            If Not Conectar() Then Exit Sub
            objrs.Open(strsql, ConexionAdo)

        End If

        'Ahora agrego los sistemas a la Agencia

        Dim sist As AgenStructures.DatosSistema
        ' AgregarSistemaAgencia with nuevo True updates an existing agency/system link rather than
        ' duplicating it, so repeating the import refreshes these rows. sist is reused, and each
        ' field set here is overwritten for every item.
        For Each item As OldStructures.Sistema In datos.Sistema
            sist.AgenciaDefecto = item.APD
            sist.CodigoAgencia = item.Codigo
            sist.CodigoEmpresa = item.EPD
            sist.Sistema = item.Numero
            AgregarSistemaAgencia(datos.Indice, sist, True)
        Next
        'Cargo el equipo 
        If Len(datos.NMaquina) > 0 Then

            Dim equip As AgenStructures.EquipoAgencia 'Equipo para poner los sistemas

            ' The reset leaves equip.ID at its default, so AgregarEquipoAgencia inserts a new
            ' equipment row on each call that has a machine name. The returned ID links the
            ' systems below to that row.
            equip = Nothing
            equip.Agencia = datos.Indice
            equip.Nombre = datos.NMaquina
            equip.Ubicacion = "importado de OldCommander"
            Dim elret As Integer = AgregarEquipoAgencia(equip)
            equip.ID = elret
            ' AgregarSistemaEquipoAgencia reads only id from this record.
            Dim agen As New AgenStructures.Agencia
            agen.id = datos.Indice

            For Each item As OldStructures.Sistema In datos.SistemaE
                sist.AgenciaDefecto = item.APD
                sist.CodigoAgencia = item.Codigo
                sist.CodigoEmpresa = item.EPD
                sist.Sistema = item.Numero
                sist.NroCarpeta = item.NroSistema
                AgregarSistemaEquipoAgencia(agen, equip, sist)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Upserts each contact record by PID: it updates when AgenciasDatos already has that ID and
    ''' inserts otherwise. Numeral goes to Celular and domicilio to Direccion. A connection failure
    ''' ends the whole loop, and earlier items stay written.
    ''' </summary>
    Public Sub ActualizarTablaOldSistemasDatos(datos As List(Of OldStructures.DatosAgencia))
        For Each item As OldStructures.DatosAgencia In datos

            Dim strsql, strsql2 As String
            If ExisteAgenciaDatosID(item.PID) Then
                'Update
                If Not Conectar() Then Exit Sub
                strsql = "Update AgenciasDatos SET Telefono = '" & TextoSql(item.Telefono) & "', Celular = '" & TextoSql(item.Numeral) & "', Encargado= '" & TextoSql(item.Encargado) & "', Direccion ='" & TextoSql(item.domicilio) & "', localidad = '" & TextoSql(item.Localidad) & "', CP = '" & TextoSql(item.CodPostal) & "', Provincia= '" & TextoSql(item.Provincia) & "', Correo = '" & TextoSql(item.Correo) & "' where ID = " & item.PID & ";"
                objrs.Open(strsql, ConexionAdo)
            Else
                'Insert
                If Not Conectar() Then Exit Sub
                strsql2 = "Insert INTO AgenciasDatos (ID, Telefono, Celular, Encargado, Direccion, localidad, CP, Provincia, Correo)values(" & item.PID & ", '" & TextoSql(item.Telefono) & "', '" & TextoSql(item.Numeral) & "','" & TextoSql(item.Encargado) & "','" & TextoSql(item.domicilio) & "','" & TextoSql(item.Localidad) & "','" & TextoSql(item.CodPostal) & "','" & TextoSql(item.Provincia) & "','" & TextoSql(item.Correo) & "');"
                objrs.Open(strsql2, ConexionAdo)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Exit Function without a value returns False, so a connection failure reads as "absent" and
    ''' the caller takes its insert branch.
    ''' </summary>
    Private Function ExisteAgenciaDatosID(id As Integer) As Boolean
        Dim strsql As String
        If Not Conectar() Then Exit Function
        strsql = "Select ID from AgenciasDatos where ID = " & id
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return False
        objrs.Close()
        Return True
    End Function

    Public Function LeerRelacionesCommander() As List(Of OldStructures.RelacionesCommander)

        Dim lista As New List(Of OldStructures.RelacionesCommander)

        Dim strsql As String
        Dim rett As OldStructures.RelacionesCommander
        If Not Conectar() Then Return New List(Of OldStructures.RelacionesCommander)

        ' Each row maps a system ID and name to the ID and name it had in the imported data.
        strsql = "Select IdNew, NombreNew, idOld, NombreOld from RelacionesComm"
        objrs.Open(strsql, ConexionAdo)
        If objrs.EOF Then objrs.Close() : Return New List(Of OldStructures.RelacionesCommander)

        objrs.MoveFirst()

        While objrs.EOF = False
            rett = Nothing
            rett.IDSistema = ((objrs.Fields(0).Value()).ToString)
            rett.Nombre = (objrs.Fields(1).Value()).ToString
            rett.IDOldSis = ((objrs.Fields(2).Value()).ToString)
            rett.NombreOld = (objrs.Fields(3).Value()).ToString
            lista.Add(rett)

            objrs.MoveNext()
        End While
        objrs.Close()


        Return lista
    End Function

    Public Sub AgregarRelacionesComm(relacion As OldStructures.RelacionesCommander)
        If Not Conectar() Then Exit Sub
        ' Both IDs are concatenated unquoted as numbers, and nothing checks for an existing pair
        ' before inserting.
        Dim strsql2 = "Insert INTO RelacionesComm (IdNew, NombreNew, idOld, NombreOld) values (" & relacion.IDSistema & ", '" & TextoSql(relacion.Nombre) & "', " & relacion.IDOldSis & ", '" & TextoSql(relacion.NombreOld) & "');"
        objrs.Open(strsql2, ConexionAdo)

    End Sub

    ''' <summary>
    ''' The While condition ends at once on an empty result, so no separate EOF check is needed.
    ''' Each item gets idSistema as IDConfig, the same value GuardarImpresoras deletes by.
    ''' </summary>
    Public Function CargarImpresoras(idSistema As Integer) As List(Of AgenStructures.ConfigImpresora)
        If Not Conectar() Then Return New List(Of AgenStructures.ConfigImpresora)

        Dim strsql As String = "Select Empresa, Tipo from Impresoras where Sistema = " & idSistema
        objrs.Open(strsql, ConexionAdo)

        Dim lista As New List(Of AgenStructures.ConfigImpresora)

        While objrs.EOF = False
            Dim colocar As AgenStructures.ConfigImpresora = Nothing
            colocar.IDConfig = idSistema
            colocar.Empresa = (objrs.Fields(0).Value()).ToString
            colocar.TipoImpresion = (objrs.Fields(1).Value()).ToString

            lista.Add(colocar)
            objrs.MoveNext()
        End While
        objrs.Close()
        Return lista
    End Function
End Class
