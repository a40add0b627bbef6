Imports System.IO

Namespace Global.Loggin_Info

    Public Class LoggingInfo

        Public Enum TiposLOG
            LOG_error
            ERR
        End Enum

        Public PathArchivo As String = ""

        ''' <summary>
        ''' Agrega una linea con fecha al archivo de log de la carpeta PathArchivo
        ''' </summary>
        Public Sub AddLog(ByVal tipo As TiposLOG, ByVal mensaje As String, ByVal codigo As Integer, ByVal detalle As String, ByVal modulo As String)
            Dim linea As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & tipo.ToString() & "] " & modulo & " (" & codigo & "): " & mensaje & " | " & detalle
            File.AppendAllText(Path.Combine(PathArchivo, "commander.log"), linea & Environment.NewLine)
        End Sub

    End Class

End Namespace
