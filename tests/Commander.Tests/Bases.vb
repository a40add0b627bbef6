'Todas las pruebas usan los mismos archivos de base en la carpeta del programa
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class ConBasesNuevas

    'Cada prueba empieza con las bases recien creadas de los esquemas por la compilacion
    Protected Sub New()
        For Each archivo As String In {"bd/commander.accdb", "configs/pcdata.data"}
            Dim destino As String = Path.Combine(Application.StartupPath, archivo)
            Directory.CreateDirectory(Path.GetDirectoryName(destino))
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, archivo), destino, True)
        Next
        If File.Exists(ArchivoLog) Then File.Delete(ArchivoLog)
    End Sub

    'Archivos que quedan abiertos tras repetir una llamada: cada conexion sin cerrar deja uno
    Protected Function ArchivosQueQuedanAbiertos(llamada As Action) As Integer
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim antes As Integer = Directory.GetFileSystemEntries("/proc/self/fd").Length
        Dim mayor As Integer = 0
        'La recoleccion puede cerrar las conexiones sueltas en medio de la serie: cuenta el mayor
        For i As Integer = 1 To 20
            llamada()
            mayor = Math.Max(mayor, Directory.GetFileSystemEntries("/proc/self/fd").Length - antes)
        Next
        Return mayor
    End Function

    Protected ReadOnly Property ArchivoLog As String
        Get
            Return Path.Combine(Application.StartupPath, "logs", "commander.log")
        End Get
    End Property

End Class
