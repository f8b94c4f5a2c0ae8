Imports System.IO
Imports Microsoft.Win32

' Jobs 1 and 2: the start-up checks of mainForm_Load, and a start with no argument.
Public Class Inicializacao
    Inherits Cenario

    ''' <summary>
    ''' Tests of the start-up checks. Each one breaks a precondition (the hosts file, the registry
    ''' or a folder) and then reads the window's state. Estado also includes whether the download
    ''' button is enabled, because a missing registry value leaves that button visible but disabled.
    ''' SemArgumento starts the test assembly in a process of its own, where Principal prints the
    ''' same kind of state string.
    ''' </summary>
    Private Function Estado() As String
        Return atualizador.Le(Function(j) j.lblMensagem.Text & "|" & j.btnDownload.Visible & "|" & j.btnDownload.Enabled & "|" & j.btnAdiar.Text)
    End Function

    <Fact>
    Sub SemInternetAJanelaFicaNaMensagemDoLoad()
        Rede("atualizacao.example")
        Abre().Aguarda()
        Assert.Equal("Verifique sua conexão com a internet!|False|True|Fechar", Estado())
        Assert.True(atualizador.Le(Function(j) j.picNoCnx.Visible))
    End Sub

    <Fact>
    Sub ServidorForaDoArEstaIndisponivel()
        ' The internet host resolves but the update host does not, so the server counts as
        ' unavailable.
        Rede("www.google.com")
        Abre().Aguarda()
        Assert.Contains("indisponível!" & vbNewLine & "Por favor, tente novamente mais tarde|False|True|Fechar", Estado())
        Assert.True(atualizador.Le(Function(j) j.picServerOff.Visible))
    End Sub

    <Fact>
    Sub SemDirCompNoRegistroAvisaEDesabilitaAtualizar()
        Dim chave = Registry.LocalMachine.OpenSubKey(Environment.GetEnvironmentVariable("CHAVE_SISTEMA"), True)
        Dim dirComp = chave.GetValue("DirComp")
        chave.DeleteValue("DirComp")
        Try
            Abre()
            ' The box about the missing directory appears before Shown ends, so it is answered
            ' before Aguarda.
            Assert.StartsWith("Diretório do", Programa.Responde(DialogResult.OK))
            atualizador.Aguarda()
            Assert.Equal("O sistema não conseguiu completar a atualização.|True|False|Fechar", Estado())
            Assert.True(atualizador.Le(Function(j) j.picErro.Visible))
        Finally
            ' The saved value is written back even on failure, so later tests find DirComp.
            chave.SetValue("DirComp", dirComp)
        End Try
    End Sub

    <Fact>
    Sub SemArgumentoNenhumProblemaEncontrado()
        Assert.Equal("Nenhum problema encontrado!" & vbNewLine & "Para atualizar o sistema, execute a ferramenta pelo Navegador.|False|Fechar", SemArgumento())
    End Sub

    <Fact>
    Sub PastaDeixadaPorAtualizacaoInterrompidaVoltaEAtualizacoesSaoVerificadas()
        ' A Bin folder renamed to Bin_ mimics an interrupted update; starting the program must
        ' rename it back and then check as usual.
        Directory.Move(Sistema & "Bin", Sistema & "Bin_")
        Assert.Equal("Existem atualizações do sistema. Deseja baixar e instalar agora?|True|Mais tarde", SemArgumento())
        Assert.True(Directory.Exists(Sistema & "Bin"))
        Assert.False(Directory.Exists(Sistema & "Bin_"))
    End Sub
End Class
