Imports System.IO

' Job 1: the start-up checks of mainForm_Load.
Public Class Inicializacao
    Implements IDisposable

    Private ReadOnly programa As Programa

    Sub New()
        File.WriteAllText(Environment.GetEnvironmentVariable("HOSTS"), "127.0.0.1 localhost" & vbLf)
        programa = Programa.Abre()
    End Sub

    <Fact>
    Sub SemInternetAJanelaFicaNaMensagemDoLoad()
        programa.Aguarda()
        Assert.Equal("Verifique sua conexão com a internet!|True|False|Fechar",
                     programa.Le(Function(j) j.lblMensagem.Text & "|" & j.picNoCnx.Visible & "|" & j.btnDownload.Visible & "|" & j.btnAdiar.Text))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        programa.Fecha()
    End Sub
End Class
