Imports System.IO

' Each test starts on the sample data laid anew, with the internet and the update
' server reachable, and leaves the window closed and the server running.
Public MustInherit Class Cenario
    Implements IDisposable

    Protected Shared ReadOnly Sistema As String = "/C/Sistema/"
    Protected Shared ReadOnly Servidor As String = Environment.GetEnvironmentVariable("SERVIDOR_FTP") & "/"
    Friend atualizador As Programa

    Sub New()
        Rede("www.google.com atualizacao.example")
        Roda("bash", Environment.GetEnvironmentVariable("STUBS") & "/amostra.sh")
    End Sub

    ' The host names that the hosts file sends to this machine.
    Protected Shared Sub Rede(nomes As String)
        File.WriteAllText(Environment.GetEnvironmentVariable("HOSTS"), "127.0.0.1 localhost " & nomes & vbLf)
    End Sub

    Protected Shared Function Roda(comando As String, argumentos As String) As String
        Dim info As New ProcessStartInfo(comando, argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using processo = Process.Start(info)
            Dim saida = processo.StandardOutput.ReadToEnd()
            processo.WaitForExit()
            Return saida.Trim()
        End Using
    End Function

    ' Starts the program with no argument, in a process of its own, and returns what its window showed.
    Protected Shared Function SemArgumento() As String
        Return Roda("mono", New Uri(GetType(Cenario).Assembly.CodeBase).LocalPath)
    End Function

    ' Stops or lets go on the update server (SIGSTOP / SIGCONT).
    Protected Shared Sub ServidorParado(parado As Boolean)
        Roda("pkill", If(parado, "-STOP", "-CONT") & " -f servidor_ftp.py")
    End Sub

    Friend Function Abre(Optional aposCarregar As Action = Nothing) As Programa
        atualizador = Programa.Abre(aposCarregar)
        Return atualizador
    End Function

    Protected Shared Function Le(arquivo As String) As String
        Return File.ReadAllText(Sistema & arquivo).Trim()
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        ServidorParado(False)
        If atualizador IsNot Nothing Then atualizador.Fecha()
    End Sub
End Class
