Imports System.IO
Imports Microsoft.Win32

' Jobs 3 to 8, started with an argument (a test host always has some): the check
' for updates, the update, its failures, cancel, details and close.
Public Class Atualizacao
    Inherits Cenario

    ''' <summary>
    ''' Tests of the update window when it is opened with an argument: each test prepares the server
    ''' or system files, opens the window with Abre, waits for it to be shown, then drives it
    ''' through atualizador and answers message boxes with Programa.Responde before checking labels,
    ''' files and folders. Estado joins the message text, the download button's visibility and the
    ''' postpone button's caption into one pipe-separated string, so one assertion covers three
    ''' controls. AtualizaComServidorParado freezes the server once a download has begun, so a test
    ''' can act while the update is in progress. Such a test must resume the server itself before it
    ''' expects success.
    ''' </summary>
    Private Function Estado() As String
        Return atualizador.Le(Function(j) j.lblMensagem.Text & "|" & j.btnDownload.Visible & "|" & j.btnAdiar.Text)
    End Function

    ' Clicks "Atualizar agora" while the server is stopped, so that the download waits.
    Private Sub AtualizaComServidorParado()
        Abre().Aguarda()
        ' The server is stopped only after Aguarda, so the check has already finished and only the
        ' download hangs.
        ServidorParado(True)
        atualizador.Clica(Function(j) j.btnDownload)
        ' The cancel button becoming visible is what shows that the download has started.
        Programa.Espera(Function() atualizador.Le(Function(j) j.btnCancel.Visible))
    End Sub

    <Fact>
    Sub VerificaEncontraAtualizacoes()
        Abre().Aguarda()
        Assert.Equal("Existem atualizações do sistema. Deseja baixar e instalar agora?|True|Mais tarde", Estado())
    End Sub

    <Fact>
    Sub NadaMaisNovoNoServidorEstaAtualizado()
        ' Removing Novo.dll and giving every server file the write time of a local file leaves the
        ' server with nothing newer to offer.
        File.Delete(Servidor & "Bin/Novo.dll")
        For Each arquivo In Directory.GetFiles(Servidor, "*", SearchOption.AllDirectories)
            File.SetLastWriteTime(arquivo, File.GetLastWriteTime(Sistema & "Docs/Leiame.txt"))
        Next
        Abre().Aguarda()
        Assert.EndsWith("está atualizado.|False|Fechar", Estado())
        Assert.True(atualizador.Le(Function(j) j.picOk.Visible))
    End Sub

    <Fact>
    Sub ServidorQueCaiDepoisDoLoadFazAVerificacaoFalhar()
        ' The hosts file is rewritten after Load and drops the update host, so the check that
        ' follows cannot reach the server.
        Abre(Sub() Rede("www.google.com")).Aguarda()
        Assert.Equal("Falha ao verificar as atualizações! Tente novamente mais tarde.|False|Fechar", Estado())
        Assert.True(atualizador.Le(Function(j) j.picErro.Visible))
    End Sub

    <Fact>
    Sub AtualizarAgoraInstalaOsArquivosNovosEGuardaOsAntigos()
        Abre().Aguarda()
        atualizador.Clica(Function(j) j.btnDownload)
        Assert.Equal("Atualização concluída com sucesso!", Programa.Responde(DialogResult.OK))
        Assert.EndsWith("foi atualizado com sucesso!|100", atualizador.Le(Function(j) j.lblMensagem.Text & "|" & j.ProgressBar1.Value))
        ' Each replaced file must hold the server's version 2, and its .bak must keep the previous
        ' version 1.
        For Each arquivo In {"Bin/Sistema.exe", "Help/Ajuda.chm", "Relats/Folha.rpt", "BD/HumDBIni77.mdb", "Docs/Manual.txt"}
            Assert.Equal("versao 2 de " & arquivo, Le(arquivo))
            Assert.Equal("versao 1 de " & arquivo, Le(arquivo & ".bak"))
        Next
        Assert.True(File.Exists(Sistema & "Docs/Vazio.txt.bak"))
        Assert.Equal("dll nova", Le("Bin/Novo.dll"))
        ' Leiame.txt must get no backup, while Vazio.txt must.
        Assert.False(File.Exists(Sistema & "Docs/Leiame.txt.bak"))
        ' Temp and Bin_ must both be gone once the update has succeeded.
        Assert.False(Directory.Exists(Sistema & "Temp"))
        Assert.False(Directory.Exists(Sistema & "Bin_"))
    End Sub

    <Fact>
    Sub ArquivoQueOServidorNaoTemFazAAtualizacaoFalhar()
        Abre().Aguarda()
        ' Novo.dll is deleted after the check has listed it, so only its download fails.
        File.Delete(Servidor & "Bin/Novo.dll")
        atualizador.Clica(Function(j) j.btnDownload)
        Assert.Equal("Falha na atualização! Tente novamente mais tarde.", Programa.Responde(DialogResult.OK))
        ' Mensagens keeps every text the label has shown, so a failure message that was later
        ' replaced can still be found.
        Assert.Contains(atualizador.Mensagens, Function(m) m.StartsWith("Falha ao baixar o arquivo") AndAlso m.Contains("Novo.dll"))
        Assert.True(atualizador.Le(Function(j) j.picErro.Visible))
        Assert.True(Directory.Exists(Sistema & "Bin"))
        Assert.False(Directory.Exists(Sistema & "Temp"))
    End Sub

    <Fact>
    Sub DiscoCheioFazAAtualizacaoFalhar()
        ' A 10 MB file (10485760 bytes) is put on the server, and the local disk is filled until
        ' only 1 MB (1048576 bytes) is free, so the download cannot fit.
        Using grande = File.Create(Servidor & "Bin/Grande.dat")
            grande.SetLength(10 * 1024 * 1024)
        End Using
        Using enche = File.Create(Sistema & "Comp/Enche.dat")
            enche.SetLength(New DriveInfo("/C").AvailableFreeSpace - 1024 * 1024)
        End Using
        Abre().Aguarda()
        atualizador.Clica(Function(j) j.btnDownload)
        Assert.Equal("Falha na atualização! Tente novamente mais tarde.", Programa.Responde(DialogResult.OK))
        Assert.False(File.Exists(Sistema & "Bin/Grande.dat"))
        Assert.False(Directory.Exists(Sistema & "Temp"))
    End Sub

    ' DirSistema as an installer writes it, and without the last backslash.
    <Theory>
    <InlineData("/C/Sistema\")>
    <InlineData("/C/Sistema")>
    Sub InstalacaoQueFalhaEDesfeita(dirSistema As String)
        ' The same rollback is checked with both spellings of DirSistema.
        Dim chave = Registry.LocalMachine.OpenSubKey(Environment.GetEnvironmentVariable("CHAVE_SISTEMA"), True)
        chave.SetValue("DirSistema", dirSistema)
        Try
            ' The corrupt archive makes the install fail after the download, which forces the
            ' changes to be undone.
            File.WriteAllText(Servidor & "BD/HumDBIni.RAR", "arquivo corrompido")
            Abre().Aguarda()
            atualizador.Clica(Function(j) j.btnDownload)
            Assert.Equal("Falha ao atualizar o sistema! Desfazendo alterações...", Programa.Responde(DialogResult.OK))
            Assert.True(atualizador.Le(Function(j) j.picErro.Visible))
            For Each arquivo In {"Bin/Sistema.exe", "Help/Ajuda.chm", "Relats/Folha.rpt", "BD/HumDBIni77.mdb"}
                Assert.Equal("versao 1 de " & arquivo, Le(arquivo))
                ' After the rollback no .bak may remain beside a restored file.
                Assert.False(File.Exists(Sistema & arquivo & ".bak"))
            Next
            Assert.False(Directory.Exists(Sistema & "Temp"))
        Finally
            ' The default value is restored even when an assertion fails, because later tests read
            ' the same key.
            chave.SetValue("DirSistema", "/C/Sistema\")
        End Try
    End Sub

    <Fact>
    Sub CancelarDesfazEDeixaOSistemaComoEstava()
        ' 50 MB is 51200 KB, the total that the wait below looks for.
        Using grande = File.Create(Servidor & "Bin/Grande.dat")
            grande.SetLength(50 * 1024 * 1024)
        End Using
        ' A leftover backup with version 0 checks that cancelling does not copy an older .bak over
        ' the current file.
        File.WriteAllText(Sistema & "Bin/Sistema.exe.bak", "versao 0 de Bin/Sistema.exe")
        Abre().Aguarda()
        atualizador.Clica(Function(j) j.btnDownload)
        ' The cancel waits until the total size is shown and progress is above zero, so it lands
        ' in the middle of the download.
        Programa.Espera(Function() atualizador.Le(Function(j) j.Label3.Text.EndsWith(" 51200 KB") AndAlso j.ProgressBar1.Value > 0))
        atualizador.Clica(Function(j) j.btnCancel)
        Assert.Equal("Deseja realmente cancelar a atualização?", Programa.Responde(DialogResult.Yes))
        Programa.Espera(Function() atualizador.Le(Function(j) j.lblMensagem.Text) = "Atualização cancelada pelo usuário!")
        ' Cancelling must reset the progress bar to zero.
        Assert.Equal(0, atualizador.Le(Function(j) j.ProgressBar1.Value))
        Assert.Equal("versao 1 de Bin/Sistema.exe", Le("Bin/Sistema.exe"))
        Assert.False(Directory.Exists(Sistema & "Bin_"))
        Assert.False(Directory.Exists(Sistema & "Temp"))
    End Sub

    <Fact>
    Sub VerDetalhesAumentaAJanelaEOcultarDiminui()
        AtualizaComServidorParado()
        atualizador.Clica(Function(j) j.btnDetalhes)
        Programa.Espera(Function() atualizador.Le(Function(j) j.btnDetalhes.Text) = "&Ocultar detalhes")
        Assert.Equal("270|True|True", atualizador.Le(Function(j) j.Height & "|" & j.lstPreview.Visible & "|" & j.ProgressBar1.Visible))
        atualizador.Clica(Function(j) j.btnDetalhes)
        Programa.Espera(Function() atualizador.Le(Function(j) j.btnDetalhes.Text) = "&Ver detalhes")
        Assert.Equal("154|False|False", atualizador.Le(Function(j) j.Height & "|" & j.lstPreview.Visible & "|" & j.ProgressBar1.Visible))
        ' The server is resumed so that the download can finish and show its success box.
        ServidorParado(False)
        Assert.Equal("Atualização concluída com sucesso!", Programa.Responde(DialogResult.OK))
    End Sub

    <Fact>
    Sub FecharDuranteAAtualizacaoERecusadoESairFecha()
        AtualizaComServidorParado()
        ' Close is posted rather than invoked, because it opens a modal box that would block
        ' Invoke.
        atualizador.Janela.BeginInvoke(Sub() atualizador.Janela.Close())
        Assert.StartsWith("Atualização em andamento!", Programa.Responde(DialogResult.OK))
        ServidorParado(False)
        Assert.Equal("Atualização concluída com sucesso!", Programa.Responde(DialogResult.OK))
        ' Once the update is finished, the postpone button closes the window.
        atualizador.Clica(Function(j) j.btnAdiar)
        Programa.Espera(Function() atualizador.Janela.IsDisposed)
    End Sub
End Class
