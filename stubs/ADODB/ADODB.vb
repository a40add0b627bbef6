' Stand-in for the ADO library (ADODB), which needs COM and is not on these machines.
' Only the members that Conexion and ConexionLocal call. The Access provider
' (Microsoft.ACE.OLEDB.12.0) is handed on to SQLite through Mono.Data.Sqlite and the SQL Server
' provider (MSOLEDBSQL) to PostgreSQL through Npgsql. As in ADO, an opened Connection holds its
' database connection until Close, and each Open of a Recordset runs on it.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Npgsql

Public Enum CursorTypeEnum
    adOpenDynamic
End Enum

Public Enum LockTypeEnum
    adLockOptimistic
End Enum

Public Class Connection

    Public Property ConnectionString As String
    Friend Abierta As DbConnection

    ''' <summary>
    ''' Abre la conexion: falla si el archivo no existe o el servidor la rechaza
    ''' </summary>
    Public Sub Open()
        Dim conexion As DbConnection = CrearConexion()
        conexion.Open()
        Abierta = conexion
    End Sub

    Public Sub Close()
        If Abierta Is Nothing Then Throw New InvalidOperationException("La conexion esta cerrada")
        Abierta.Dispose()
        Abierta = Nothing
    End Sub

    ''' <summary>
    ''' 0 cerrada, 1 abierta (adStateClosed, adStateOpen)
    ''' </summary>
    Public ReadOnly Property State As Integer
        Get
            Return If(Abierta Is Nothing, 0, 1)
        End Get
    End Property

    Private Function CrearConexion() As DbConnection
        Dim partes As New Dictionary(Of String, String)
        For Each parte As String In ConnectionString.Split(";"c)
            Dim i As Integer = parte.IndexOf("="c)
            If i > 0 Then partes(parte.Substring(0, i).Trim().ToLower()) = parte.Substring(i + 1).Trim()
        Next
        Select Case partes("provider").ToLower()
            Case "microsoft.ace.oledb.12.0"
                Dim archivo As String = partes("data source").Replace("\", "/")
                If Not File.Exists(archivo) Then Throw New FileNotFoundException("No se encuentra el archivo de base de datos")
                Return New SqliteConnection("Data Source=" & archivo & ";Version=3")
            Case "msoledbsql"
                Dim servidor As String() = partes("data source").Split(","c)
                Dim datos As New NpgsqlConnectionStringBuilder()
                datos.Host = servidor(0).Trim()
                datos.Port = CInt(servidor(1).Trim())
                datos.Database = partes("initial catalog")
                datos.Username = partes("user id")
                datos.Password = partes("password")
                Return New NpgsqlConnection(datos.ConnectionString)
        End Select
        Throw New NotSupportedException("Proveedor no soportado: " & partes("provider"))
    End Function

End Class

Public Class Field

    Public ReadOnly Property Value As Object

    Friend Sub New(ByVal valor As Object)
        Value = valor
    End Sub

End Class

Public Class Recordset

    Private filas As List(Of Object())
    Private posicion As Integer

    ''' <summary>
    ''' Un SELECT deja el recordset abierto con sus filas; cualquier otra sentencia lo deja cerrado
    ''' </summary>
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockOptimistic)
        Dim sql As String = Regex.Replace(Source.Trim().TrimEnd(";"c), "^select\s+top\s+(\d+)\s+(.*)$", "Select $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        filas = Nothing
        If ActiveConnection Is Nothing OrElse ActiveConnection.Abierta Is Nothing Then Throw New InvalidOperationException("La conexion esta cerrada")
        Using comando As DbCommand = ActiveConnection.Abierta.CreateCommand()
            comando.CommandText = sql
            If Not sql.StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
                comando.ExecuteNonQuery()
                Return
            End If
            Dim leidas As New List(Of Object())
            Using lector As DbDataReader = comando.ExecuteReader()
                While lector.Read()
                    Dim fila(lector.FieldCount - 1) As Object
                    lector.GetValues(fila)
                    leidas.Add(fila)
                End While
            End Using
            filas = leidas
            posicion = 0
        End Using
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return posicion >= FilasAbiertas().Count
        End Get
    End Property

    Public ReadOnly Property Fields(ByVal indice As Integer) As Field
        Get
            If EOF Then Throw New InvalidOperationException("No hay un registro actual: el recordset esta en EOF")
            Return New Field(filas(posicion)(indice))
        End Get
    End Property

    Public Sub MoveFirst()
        FilasAbiertas()
        posicion = 0
    End Sub

    Public Sub MoveNext()
        FilasAbiertas()
        posicion += 1
    End Sub

    Public Sub Close()
        FilasAbiertas()
        filas = Nothing
    End Sub

    Private Function FilasAbiertas() As List(Of Object())
        If filas Is Nothing Then Throw New InvalidOperationException("El recordset esta cerrado")
        Return filas
    End Function

End Class
