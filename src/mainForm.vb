Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.File
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class mainForm

    Dim ErroInicializacao As Boolean
    Dim ErroAtualizacaoAnterior As Boolean
    ''' <summary>
    ''' Root folder of the installed system, read from the registry in mainForm_Load. Every local
    ''' path is built from it: the live folders, the Temp staging tree and the "_"-suffixed folders
    ''' used while updating.
    ''' </summary>
    Dim DirSistema As String = ""
    ''' <summary>
    ''' Staging root where downloads are written, mirroring the remote layout (Temp\Bin, Temp\BD,
    ''' and so on). It is set at the end of mainForm_Load and set again by fSistemaEmUso. It always
    ''' ends with a backslash, and later code concatenates onto it on that basis.
    ''' </summary>
    Dim DirSistemaTemp As String = ""
    ''' <summary>
    ''' Read from the registry only so that mainForm_Load can check that the folder exists. No other
    ''' code here uses it.
    ''' </summary>
    Dim DirComp As String = ""
    Const pVersao As String = "8.0"

    ''' <summary>
    ''' Remote folder suffixes appended to host. Each one also becomes the leading segment of the
    ''' relative names queued for download, as in "/Bin/x.dll".
    ''' </summary>
    Const remoteBIN As String = "/Bin/"
    Const remoteHelp As String = "/Help/"
    Const remoteRelats As String = "/Relats/"
    Const remoteBD As String = "/BD/"
    Const remoteDocs As String = "/Docs/"

    ''' <summary>
    ''' Server root and login shared by every FtpWebRequest in this form. Remote paths are joined to
    ''' it by plain concatenation.
    ''' </summary>
    Const host As String = "ftp://atualizacao.example"
    Const user As String = "usuario_ftp"
    Const pwd As String = "FTP_PASSWORD_PLACEHOLDER"
    ''' <summary>
    ''' Local target of the file being downloaded right now. baixarArquivo writes it on the worker
    ''' thread, and DownloadError reads it on the UI thread to build its message.
    ''' </summary>
    Dim whereToSave As String

    ''' <summary>
    ''' Hidden ListBoxes used only as item lists. inicializaControles recreates both, which empties
    ''' them. The failure list is filled by the worker and read by AtualizacaoTerminada.
    ''' </summary>
    Dim lstArquivosFalha As ListBox
    ''' <summary>
    ''' Relative remote paths queued by ListaArquivosFTP during the Shown check.
    ''' BackgroundWorker1_DoWork iterates them in order, and btnDownload_Click uses their count as
    ''' the overall progress maximum.
    ''' </summary>
    Dim lstArquivosDownload As ListBox

    ''' <summary>
    ''' Shared stop flag. The listing loop and mainForm_Shown check it between folders.
    ''' btnDownload_Click sets it when the user gives up on the folder-in-use prompt, and
    ''' AtualizacaoTerminada sets it on cancel so a later call skips installing.
    ''' </summary>
    Dim mCancela As Boolean = False

    ''' <summary>
    ''' Delegate types used with Me.Invoke so the worker thread can run these UI-updating methods on
    ''' the form's thread.
    ''' </summary>
    Public Delegate Sub AtualizacaoTerminadaSafe(ByVal cancelled As Boolean)
    Public Delegate Sub ChangeTextsSafe(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
    Public Delegate Sub DownloadCompleteSafe(ByVal cancelled As Boolean)
    Public Delegate Sub DownloadErrorSafe(ByVal erro As Boolean)
    Public Delegate Sub FileCompleteSafe(ByVal item As String)
    Public Delegate Sub IncrementaPercentSafe()


#Region "Métodos de Conexão"

#Region "Verificações"
    ''' <summary>
    ''' Tries a plain TCP connection to a public web host on port 80. Any exception (name lookup,
    ''' refusal, timeout) yields False, which mainForm_Load treats as "no internet".
    ''' </summary>
    Public Shared Function VerificaConexao_TcpSocket() As Boolean
        Try
            Dim IpTcpClient As New TcpClient("www.google.com", 80)
            IpTcpClient.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Probes the update server by requesting a listing of the Bin folder with the shared
    ''' credentials. Getting a response is enough; the listing body is never read.
    ''' </summary>
    Public Shared Function VerificaConexao_Ftp() As Boolean
        Dim request As FtpWebRequest = WebRequest.Create(host & remoteBIN)
        Dim response As FtpWebResponse = Nothing
        Try
            request.Credentials = New NetworkCredential(user, pwd)
            request.KeepAlive = True
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.ListDirectory
            ' Lets the form repaint before GetResponse blocks the UI thread.
            Application.DoEvents()
            response = request.GetResponse
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Runs on success as well, because the Return inside Try still passes through Finally.
            ' The response is released either way.
            If Not IsNothing(response) Then response.Close()
            request = Nothing
            response = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Rotinas Locais"
    ''' <summary>
    ''' Moves every staged file from Temp\&lt;folder&gt;\ into the matching live folder, which
    ''' fSistemaEmUso has renamed with a "_" suffix. For example, "C:\App\Temp\Bin\x.dll" loses
    ''' "Temp\" to become "C:\App\Bin\x.dll", then becomes "C:\App\Bin_\x.dll". Replaced files keep
    ''' a ".bak" copy so fReverteAtualizacao can undo them. Returns False on the first exception.
    ''' </summary>
    Function fAtualizaSistema() As Boolean
        Dim strDirSistemaTemp As String = ""
        Dim pArquivo As String = ""
        Dim arqColl As New Collection
        Try
            lblMensagem.Text = "Atualizando o sistema..."
            ' Guarantees a single trailing backslash so the folder names below join cleanly.
            strDirSistemaTemp = DirSistemaTemp & IIf(DirSistemaTemp.EndsWith("\"), "", "\")

            ' The five staging folders, visited in this order. btnDownload_Click creates them
            ' before downloading, so GetFiles finds each one.
            arqColl.Add(strDirSistemaTemp & "Bin\")
            arqColl.Add(strDirSistemaTemp & "Help\")
            arqColl.Add(strDirSistemaTemp & "Relats\")
            arqColl.Add(strDirSistemaTemp & "BD\")
            arqColl.Add(strDirSistemaTemp & "Docs\")

            For Each dirAtual As String In arqColl
                ' GetFiles is not recursive, so only files directly inside each staging folder are
                ' installed.
                For Each arquivo As String In Directory.GetFiles(dirAtual)
                    pArquivo = arquivo.Replace("Temp\", "")
                    pArquivo = pArquivo.Replace("Bin\", "Bin_\")
                    pArquivo = pArquivo.Replace("Help\", "Help_\")
                    pArquivo = pArquivo.Replace("Relats\", "Relats_\")
                    pArquivo = pArquivo.Replace("BD\", "BD_\")
                    pArquivo = pArquivo.Replace("Docs\", "Docs_\")
                    ' Files bound for the database folder arrive as an archive that has to be
                    ' extracted before it can be placed.
                    If pArquivo.IndexOf("\BD_\") > -1 Then
                        ' Target in BD_ for the extracted database. The whole path is upper-cased
                        ' before the archive name is swapped for the database name; Windows paths
                        ' ignore case, so it still points at the same folder.
                        Dim pArquivoBD As String = pArquivo.ToUpper.Replace("HUMDBINI.RAR", "HumDBIni77.mdb")
                        ' Extraction needs a .RAR file and Rar.exe beside it. With
                        ' "C:\App\Temp\BD\HumDBIni.RAR", the file name is stripped to
                        ' "C:\APP\TEMP\BD\", "\Rar.exe" is appended, and the doubled backslash
                        ' collapses to "C:\APP\TEMP\BD\Rar.exe". That is where btnDownload_Click
                        ' copies the tool.
                        If arquivo.ToUpper.EndsWith(".RAR") AndAlso System.IO.File.Exists((arquivo.ToUpper.Replace("HUMDBINI.RAR", "") & "\Rar.exe").Replace("\\", "\")) Then
                            Dim p As Process
                            Application.DoEvents()
                            ' Removing "\BD" from "C:\APP\TEMP\BD\" gives "C:\APP\TEMP\", which is
                            ' used as the destination. UnRar adds "BD\Rar.exe" back onto it to
                            ' find the executable.
                            p = UnRar(arquivo.ToUpper.Replace("HUMDBINI.RAR", "").Replace("\BD", ""), arquivo)
                            Application.DoEvents()
                            ' UnRar returns as soon as the extractor starts, so this loop pumps
                            ' messages to keep the form responsive until the process exits.
                            Do While p.HasExited = False
                                Process.GetProcessById(p.Id)
                                Application.DoEvents()
                            Loop
                            If System.IO.File.Exists(arquivo.Replace("HumDBIni.rar", "HumDBIni77.mdb")) Then
                                If System.IO.File.Exists(pArquivoBD) Then
                                    ' File.Replace swaps the new database in and keeps the
                                    ' previous one as ".bak", the suffix fReverteAtualizacao looks
                                    ' for.
                                    System.IO.File.Replace(arquivo.ToUpper.Replace("HUMDBINI.RAR", "HumDBIni77.mdb"), pArquivoBD, pArquivoBD & ".bak")
                                Else
                                    System.IO.File.Move(arquivo.ToUpper.Replace("HUMDBINI.RAR", "HumDBIni77.mdb"), pArquivoBD)
                                End If
                            End If
                        End If
                    Else
                        If System.IO.File.Exists(pArquivo) Then
                            ' Overwrites an existing live file and keeps the old one as
                            ' "<name>.bak". A file that is not yet installed is simply moved in,
                            ' with no backup.
                            System.IO.File.Replace(arquivo, pArquivo, pArquivo & ".bak")
                        Else
                            System.IO.File.Move(arquivo, pArquivo)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Stops at the first error. Files already moved stay in the "_" folders; the caller
            ' then runs fReverteAtualizacao.
            Return False
        End Try
        ' Renames the folders back and deletes the staging tree. Its result is not checked here.
        fLimpaTemp()
        Return True
    End Function
    ''' <summary>
    ''' Undoes fAtualizaSistema inside each "_" folder in two passes. The first deletes every file
    ''' that has a ".bak" sibling; the second renames each ".bak" back. For example, "Bin_\x.dll" is
    ''' deleted and "Bin_\x.dll.bak" becomes "x.dll". It must run while the folders still carry the
    ''' underscore, and it ends with fLimpaTemp.
    ''' </summary>
    Function fReverteAtualizacao() As Boolean

        ' pDirSistema ends with a backslash, so the "_\" appended below forms paths such as
        ' "C:\App\Bin_\".
        Dim pDirSistema As String = DirSistema & IIf(DirSistema.EndsWith("\"), "", "\")
        Dim pDirBin As String = ""
        Dim pDirHelp As String = ""
        Dim pDirRelats As String = ""
        Dim pDirBD As String = ""
        Dim pDirDocs As String = ""

        Try
            lblMensagem.Text = "Cancelando atualização..."

            pDirBin = pDirSistema & "Bin"
            pDirHelp = pDirSistema & "Help"
            pDirRelats = pDirSistema & "Relats"
            pDirBD = pDirSistema & "BD"
            pDirDocs = pDirSistema & "Docs"

            '/*** APAGA O BACKUP DOS ARQUIVOS ***/
            For Each arquivo As String In Directory.GetFiles(pDirBin & "_\")
                If arquivo.EndsWith(".bak") Then
                    ' Removing ".bak" from the backup's path gives the path of the newer file to
                    ' delete.
                    System.IO.File.Delete(arquivo.Replace(".bak", ""))
                    ' Waits until the deleted file is really gone before the rename pass reuses
                    ' its name.
                    While System.IO.File.Exists(arquivo.Replace(".bak", ""))
                        lblMensagem.Text = "Revertendo o arquivo " & arquivo.Replace(".bak", "") & "..."
                    End While
                End If
            Next
            '/*** RENOMEIA OS ARQUIVOS DE VOLTA PARA OS NOMES ORIGINAIS ****/
            For Each arquivo As String In Directory.GetFiles(pDirBin & "_\")
                If arquivo.EndsWith(".bak") Then
                    ' RenameFile takes only a new file name, not a path, so the last path segment
                    ' is taken and its ".bak" removed.
                    Dim partesCaminho() As String = arquivo.Split("\"c, "/"c)
                    My.Computer.FileSystem.RenameFile(arquivo, partesCaminho(UBound(partesCaminho)).Replace(".bak", ""))
                End If
            Next

            '/*** APAGA O BACKUP DOS ARQUIVOS ***/
            For Each arquivo As String In Directory.GetFiles(pDirHelp & "_\")
                If arquivo.EndsWith(".bak") Then
                    System.IO.File.Delete(arquivo.Replace(".bak", ""))
                    While System.IO.File.Exists(arquivo.Replace(".bak", ""))
                        lblMensagem.Text = "Revertendo o arquivo " & arquivo.Replace(".bak", "") & "..."
                    End While
                End If
            Next
            '/*** RENOMEIA OS ARQUIVOS DE VOLTA PARA OS NOMES ORIGINAIS ****/
            For Each arquivo As String In Directory.GetFiles(pDirHelp & "_\")
                If arquivo.EndsWith(".bak") Then
                    Dim partesCaminho() As String = arquivo.Split("\"c, "/"c)
                    My.Computer.FileSystem.RenameFile(arquivo, partesCaminho(UBound(partesCaminho)).Replace(".bak", ""))
                End If
            Next

            '/*** APAGA O BACKUP DOS ARQUIVOS ***/
            For Each arquivo As String In Directory.GetFiles(pDirRelats & "_\")
                If arquivo.EndsWith(".bak") Then
                    System.IO.File.Delete(arquivo.Replace(".bak", ""))
                    While System.IO.File.Exists(arquivo.Replace(".bak", ""))
                        lblMensagem.Text = "Revertendo o arquivo " & arquivo.Replace(".bak", "") & "..."
                    End While
                End If
            Next
            '/*** RENOMEIA OS ARQUIVOS DE VOLTA PARA OS NOMES ORIGINAIS ****/
            For Each arquivo As String In Directory.GetFiles(pDirRelats & "_\")
                If arquivo.EndsWith(".bak") Then
                    Dim partesCaminho() As String = arquivo.Split("\"c, "/"c)
                    My.Computer.FileSystem.RenameFile(arquivo, partesCaminho(UBound(partesCaminho)).Replace(".bak", ""))
                End If
            Next

            '/*** APAGA O BACKUP DOS ARQUIVOS ***/
            For Each arquivo As String In Directory.GetFiles(pDirBD & "_\")
                If arquivo.EndsWith(".bak") Then
                    System.IO.File.Delete(arquivo.Replace(".bak", ""))
                    While System.IO.File.Exists(arquivo.Replace(".bak", ""))
                        lblMensagem.Text = "Revertendo o arquivo " & arquivo.Replace(".bak", "") & "..."
                    End While
                End If
            Next
            '/*** RENOMEIA OS ARQUIVOS DE VOLTA PARA OS NOMES ORIGINAIS ****/
            For Each arquivo As String In Directory.GetFiles(pDirBD & "_\")
                If arquivo.EndsWith(".bak") Then
                    Dim partesCaminho() As String = arquivo.Split("\"c, "/"c)
                    My.Computer.FileSystem.RenameFile(arquivo, partesCaminho(UBound(partesCaminho)).Replace(".bak", ""))
                End If
            Next

            '/*** APAGA O BACKUP DOS ARQUIVOS ***/
            For Each arquivo As String In Directory.GetFiles(pDirDocs & "_\")
                If arquivo.EndsWith(".bak") Then
                    System.IO.File.Delete(arquivo.Replace(".bak", ""))
                    While System.IO.File.Exists(arquivo.Replace(".bak", ""))
                        lblMensagem.Text = "Revertendo o arquivo " & arquivo.Replace(".bak", "") & "..."
                    End While
                End If
            Next
            '/*** RENOMEIA OS ARQUIVOS DE VOLTA PARA OS NOMES ORIGINAIS ****/
            For Each arquivo As String In Directory.GetFiles(pDirDocs & "_\")
                If arquivo.EndsWith(".bak") Then
                    Dim partesCaminho() As String = arquivo.Split("\"c, "/"c)
                    My.Computer.FileSystem.RenameFile(arquivo, partesCaminho(UBound(partesCaminho)).Replace(".bak", ""))
                End If
            Next

        Catch ex As Exception
            Return False
        End Try
        ' Renames the folders back and deletes the staging tree. Its failure becomes this method's
        ' failure.
        If Not fLimpaTemp() Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Prepares the live install for replacement and returns "" on success or an error text to
    ''' show. It kills processes whose executable path contains a fixed install-folder marker,
    ''' sparing any whose name contains "ATUALIZADOR". It then renames the five folders with a "_"
    ''' suffix. btnDownload_Click retries it until it returns "" or the user cancels.
    ''' </summary>
    Function fSistemaEmUso() As String
        Dim pDirSistema As String = DirSistema
        Try
            ' Strips one trailing backslash so "\Bin" and the other folder names can be appended.
            If DirSistema.EndsWith("\") Then pDirSistema = DirSistema.Substring(0, DirSistema.Length - 1)
            If System.IO.Directory.Exists(pDirSistema) Then
                Dim ps As Process()
                ps = System.Diagnostics.Process.GetProcesses()
                For Each p As Process In ps
                    ' Reading MainModule throws for processes this one cannot inspect. Such
                    ' processes are skipped silently.
                    Try
                        If p.MainModule.FileName.ToUpper.IndexOf("HUMANUS 8.0") > -1 Then
                            If p.ProcessName.ToUpper.IndexOf("ATUALIZADOR") = -1 Then
                                p.Kill()
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' The renames run one by one. If any fails, the Catch block renames back whichever
                ' folders already carry the underscore, so the install is not left half-renamed.
                My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Bin", "Bin_")
                My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Help", "Help_")
                My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Relats", "Relats_")
                My.Computer.FileSystem.RenameDirectory(pDirSistema & "\BD", "BD_")
                My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Docs", "Docs_")
                ' Staging root is rebuilt here as "<DirSistema>\Temp\", matching the value set in
                ' mainForm_Load.
                DirSistemaTemp = DirSistema & If(Not DirSistema.EndsWith("\"), "\", "") & "Temp\"
                Return ""
            Else
                Return "Diretório do sistema Humanus não encontrado!"
            End If
        Catch ex As Exception
            If System.IO.Directory.Exists(pDirSistema & "\Bin_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Bin_", "Bin")
            If System.IO.Directory.Exists(pDirSistema & "\Help_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Help_", "Help")
            If System.IO.Directory.Exists(pDirSistema & "\Relats_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Relats_", "Relats")
            If System.IO.Directory.Exists(pDirSistema & "\BD_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "\BD_", "BD")
            If System.IO.Directory.Exists(pDirSistema & "\Docs_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "\Docs_", "Docs")
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Renames each existing "_" folder back to its plain name and skips any that are absent, so it
    ''' can be called repeatedly. Returns False on the first rename that throws, for example when a
    ''' folder is still open elsewhere; fLimpaTemp retries on that.
    ''' </summary>
    Private Function fRestauraNomeDiretorio() As Boolean
        Try
            Dim pDirSistema As String = DirSistema & IIf(DirSistema.EndsWith("\"), "", "\")
            ' Trims the shared DirSistema field itself. Code that runs afterwards sees the root
            ' without a trailing backslash; pDirSistema was already built with one.
            If DirSistema.EndsWith("\") Then DirSistema = DirSistema.Substring(0, DirSistema.Length - 1)
            If System.IO.Directory.Exists(pDirSistema & "Bin_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "Bin_", "Bin")
            If System.IO.Directory.Exists(pDirSistema & "Help_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "Help_", "Help")
            If System.IO.Directory.Exists(pDirSistema & "Relats_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "Relats_", "Relats")
            If System.IO.Directory.Exists(pDirSistema & "BD_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "BD_", "BD")
            If System.IO.Directory.Exists(pDirSistema & "Docs_") Then My.Computer.FileSystem.RenameDirectory(pDirSistema & "Docs_", "Docs")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores the folder names, asking the user to retry while a folder is in use, then deletes
    ''' the whole staging tree. Returns False if deletion throws, for example when DirSistemaTemp
    ''' does not exist.
    ''' </summary>
    Private Function fLimpaTemp() As Boolean
        Try
            lblMensagem.Text = "Removendo arquivos temporários..."

            ' Loops until the renames succeed or the user presses Cancel.
            While Not fRestauraNomeDiretorio()
                If MessageBox.Show("O diretório está em uso, feche todas as janelas para continuar.", "Aviso", MessageBoxButtons.RetryCancel, _
                                                 MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Retry Then
                Else
                    MessageBox.Show("Atualização cancelada pelo usuário! Renomeie manualmente o diretório do sistema, " & _
                                    "removendo o sinal de underline do final do nome.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' After a Cancel the folders keep their underscore, and the user is told to
                    ' rename them by hand. Deletion of Temp below still runs.
                    Exit While
                End If
            End While

            ' Recursive delete of the staging tree, including any partly downloaded files.
            System.IO.Directory.Delete(DirSistemaTemp, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Rotinas Background"
    '/*** TERMINOU O DOWNLOAD DE TODOS OS ARQUIVOS ***/
    Public Sub AtualizacaoTerminada(ByVal cancelled As Boolean)
        Try
            If cancelled Then
                mCancela = True
                If Not fLimpaTemp() Then
                    setaPic(crPic.picErro)
                    lblMensagem.Text = "Falha na atualização! Tente novamente mais tarde."
                    MessageBox.Show("Não foi possível reverter a atualização! Tente novamente mais tarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                lblMensagem.Text = "Atualização cancelada pelo usuário!"
                setaPic(crPic.picInfo)
            ElseIf lstArquivosFalha.Items.Count > 0 Then
                fLimpaTemp()
                setaPic(crPic.picErro)
                lblMensagem.Text = "Falha na atualização! Tente novamente mais tarde."
                lstPreview.Items.Clear()
                lstPreview.Items.AddRange(lstArquivosFalha.Items)
                MessageBox.Show("Falha na atualização! Tente novamente mais tarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                If mCancela Then
                    setaPic(crPic.picInfo)
                Else
                    lblMensagem.Text = "Iniciando atualização do sistema..."
                    ' Installation runs only here, after every file has downloaded without error.
                    If Not fAtualizaSistema() Then
                        lblMensagem.Text = "Falha na atualização do sistema."
                        MessageBox.Show("Falha ao atualizar o sistema! Desfazendo alterações...", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        lblMensagem.Text = "Revertendo atualização..."
                        ' Reverting needs the "_" folders, which exist at this point because
                        ' fAtualizaSistema does not rename them back when it fails.
                        If Not fReverteAtualizacao() Then
                            lblMensagem.Text = "Falha na atualização! Tente novamente mais tarde."
                            MessageBox.Show("Não foi possível reverter a atualização! Tente novamente mais tarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                        setaPic(crPic.picErro)
                    Else
                        lblMensagem.Text = "O Humanus foi atualizado com sucesso!"
                        setaPic(crPic.picOk)
                        MessageBox.Show("Atualização concluída com sucesso!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            ' Runs on every outcome. inicializaControles also recreates both internal lists.
            ' Hiding btnDownload afterwards leaves only the exit button, so the update cannot be
            ' started again from this window.
            ProgressBar1.Visible = False
            ProgressBarGeral.Visible = False
            btnDetalhes.Visible = False
            inicializaControles()
            btnDownload.Visible = False
            btnAdiar.Text = "&Sair"
        End Try
    End Sub

    '/*** TERMINOU O DOWNLOAD DE UM ARQUIVO  ***/
    Sub DownloadComplete(ByVal cancelled As Boolean)
        ProgressBar1.Value = IIf(cancelled, 0, ProgressBar1.Maximum)
    End Sub

    Sub DownloadError(ByVal erro As Boolean)
        setaPic(crPic.picErro)
        ' whereToSave was set by baixarArquivo before the failing request, so the message names
        ' the local target path.
        lblMensagem.Text = "Falha ao baixar o arquivo " & whereToSave & "!"
    End Sub

    '/*** ATUALIZA O PERCENTUAL DE DOWNLOAD DE UM ARQUIVO ***/
    Sub ChangeTexts(ByVal length As Long, ByVal position As Integer, ByVal percent As Integer, ByVal speed As Double)
        Label3.Text = "Tamanho do arquivo: " & Math.Round(length / 1024, 2) & " KB"
        If speed = -1 Then
            Label2.Text = "Velocidade: calculando..."
        Else
            Label2.Text = "Velocidade: " & Math.Round(speed / 1024, 2) & " KB/s"
        End If
        ' ProgressBar1 keeps its default range in this code, so percent is expected to stay
        ' between 0 and 100.
        ProgressBar1.Value = percent
    End Sub
    '/*** TERMINOU O DOWNLOAD DE UM ARQUIVO, ATUALIZA O PERCENTUAL PARA O PROXIMO ***/

    Public Sub FileComplete(ByVal item As String)
        lstPreview.Items.Add(item)
        lstPreview.SelectedIndex = lstPreview.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Called once per file before its download starts, so the count includes the file in progress.
    ''' With Value 3 and Maximum 12, the label shows "Baixando 3 de 12 arquivos. (25.00%)".
    ''' </summary>
    Public Sub IncrementaPercentGeral()
        ProgressBarGeral.Value += 1
        Dim percentage As Double = ProgressBarGeral.Value * 100 / ProgressBarGeral.Maximum
        lblProcessado.Text = "Baixando " & ProgressBarGeral.Value
        lblTotal.Text = " de " & ProgressBarGeral.Maximum & " arquivos. (" & String.Format("{0:0.00}", percentage) & "%)"
    End Sub

#End Region

#Region "Down"
    ''' <summary>
    ''' Starts the update. It first retries fSistemaEmUso until the live folders are renamed or the
    ''' user cancels. It then builds the staging tree, copies the extractor into Temp\BD and hands
    ''' the queued list to the worker.
    ''' </summary>
    Private Sub btnDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownload.Click
        '/**** PREPARA CONTROLES, E INICIA PROCESSO THREAD ***/
        Dim verificaSistema As String = ""
        setaPic(crPic.picUpdating)

        verificaSistema = fSistemaEmUso()
        Do While verificaSistema <> ""
            If MessageBox.Show(verificaSistema & vbCrLf & vbCrLf & "O sistema ou o diretório não pode estar em uso nas estações! Deseja continuar?", "Aviso", MessageBoxButtons.RetryCancel, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Retry Then
                mCancela = True
                Exit Do
            Else
                verificaSistema = fSistemaEmUso()
            End If
        Loop
        If mCancela Then
            lblMensagem.Text = "Atualização cancelada pelo usuário!"
            ' On cancel, called directly with False. mCancela is already set, so it only shows the
            ' info icon and resets the controls.
            AtualizacaoTerminada(False)
            Exit Sub
        End If
        ' The staging root and its five subfolders must exist before downloads write into them and
        ' before fAtualizaSistema lists them.
        If Not System.IO.Directory.Exists(DirSistemaTemp) Then System.IO.Directory.CreateDirectory(DirSistemaTemp)
        If Not System.IO.Directory.Exists(DirSistemaTemp & "Bin") Then System.IO.Directory.CreateDirectory(DirSistemaTemp & "Bin")
        If Not System.IO.Directory.Exists(DirSistemaTemp & "Help") Then System.IO.Directory.CreateDirectory(DirSistemaTemp & "Help")
        If Not System.IO.Directory.Exists(DirSistemaTemp & "Relats") Then System.IO.Directory.CreateDirectory(DirSistemaTemp & "Relats")
        If Not System.IO.Directory.Exists(DirSistemaTemp & "BD") Then System.IO.Directory.CreateDirectory(DirSistemaTemp & "BD")
        If Not System.IO.Directory.Exists(DirSistemaTemp & "Docs") Then System.IO.Directory.CreateDirectory(DirSistemaTemp & "Docs")

        Dim mArqUnrar As String = ""
        ' Extractor location is derived from the staging root. "C:\App\Temp\" loses "\Temp" to
        ' become "C:\App\", "\Updater\Rar.exe" is appended, and the doubled backslash collapses,
        ' giving "C:\App\Updater\Rar.exe".
        mArqUnrar = (DirSistemaTemp.Replace("\Temp", "") & "\Updater\Rar.exe").Replace("\\", "\")
        ' Places Rar.exe where fAtualizaSistema and UnRar expect it. Without the copy, database
        ' archives are skipped during installation.
        If System.IO.File.Exists(mArqUnrar) Then System.IO.File.Copy(mArqUnrar, DirSistemaTemp & "BD\Rar.exe", True)

        btnCancel.Visible = True
        btnDownload.Visible = False
        btnAdiar.Visible = False
        btnDetalhes.Visible = True
        lblMensagem.Text = "Aguarde! Baixando os arquivos do sistema..."
        ProgressBar1.Visible = True
        ProgressBarGeral.Visible = True
        ' The overall bar counts files: IncrementaPercentGeral adds one per queued entry.
        ProgressBarGeral.Maximum = lstArquivosDownload.Items.Count
        ProgressBarGeral.Value = 0
        ' DoWork now runs on a pool thread, so any further UI change from it must go through
        ' Me.Invoke.
        BackgroundWorker1.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Asks the server for a file's size in bytes. It returns 0 on any failure, which baixarArquivo
    ''' treats as unknown size and reports as 0 percent.
    ''' </summary>
    Private Function GetSizeFile(ByVal Uri As String) As Long
        Dim request As FtpWebRequest = WebRequest.Create(Uri)
        Dim response As FtpWebResponse = Nothing
        Try
            request.Credentials = New NetworkCredential(user, pwd)
            request.KeepAlive = True
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.GetFileSize
            Application.DoEvents()
            response = request.GetResponse
            Return response.ContentLength
        Catch ex As Exception
            Return 0
        Finally
            If Not IsNothing(response) Then response.Close()
            request = Nothing
            response = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches a second detailed listing of the folder only to count its lines. ListaArquivosFTP
    ''' uses the count as the progress maximum. Returns 0 when the request fails.
    ''' </summary>
    Private Function fGetNroArquivosFTP(ByVal pDiretorio As String) As Long
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse = Nothing,
          reader As StreamReader = Nothing, responseStream As Stream = Nothing
        Dim enderecoFtp As String = host & pDiretorio

        Try
            System.Windows.Forms.Application.DoEvents()
            request = DirectCast(WebRequest.Create(enderecoFtp), FtpWebRequest)
            request.Credentials = New NetworkCredential(user, pwd)
            request.UsePassive = True
            request.KeepAlive = True
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            Application.DoEvents()
            response = DirectCast(request.GetResponse(), FtpWebResponse)
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)

            ' UBound + 1 is the number of pieces after splitting the listing text on line breaks.
            Return UBound(reader.ReadToEnd().Split(Environment.NewLine)) + 1
        Catch ex As Exception
            Return 0
        Finally
            If Not IsNothing(reader) Then reader.Close()
            If Not IsNothing(responseStream) Then responseStream.Close()
            If Not IsNothing(response) Then response.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the folder's detailed listing line by line and queues each file whose server time is
    ''' newer than the local copy, or which is missing locally. The parsing expects
    ''' "month-day-year", two spaces, the time, and the file name from column 39 onward. Any
    ''' exception sets mCancela, which stops mainForm_Shown from checking the remaining folders.
    ''' </summary>
    Private Sub ListaArquivosFTP(ByVal pDiretorio As String)
        Dim request As FtpWebRequest
        Dim response As FtpWebResponse,
          reader As StreamReader, responseStream As Stream
        Dim enderecoFtp As String = host & pDiretorio

        Try
            System.Windows.Forms.Application.DoEvents()
            request = DirectCast(WebRequest.Create(enderecoFtp), FtpWebRequest)
            request.Credentials = New NetworkCredential(user, pwd)
            request.UsePassive = True
            request.KeepAlive = True
            request.UseBinary = True
            request.Method = WebRequestMethods.Ftp.ListDirectoryDetails
            Application.DoEvents()
            response = DirectCast(request.GetResponse(), FtpWebResponse)
            responseStream = response.GetResponseStream()
            reader = New StreamReader(responseStream)
            Dim linha As String = ""
            Dim percentual As Double = 0
            ' Separate listing request, so the bar's maximum comes from a second read of the same
            ' folder.
            ProgressBarGeral.Maximum = fGetNroArquivosFTP(pDiretorio)
            ProgressBarGeral.Value = 0
            ProgressBarGeral.Step = 1
            Do While Not reader.EndOfStream
                If mCancela Then Exit Do
                linha = reader.ReadLine()
                Application.DoEvents()
                ' The bar advances for every line read, including directories and skipped entries.
                ProgressBarGeral.PerformStep()
                lblProcessado.Text = "Verificando " & ProgressBarGeral.Value
                percentual = ProgressBarGeral.Value * 100 / ProgressBarGeral.Maximum
                lblTotal.Text = " de " & ProgressBarGeral.Maximum & " arquivos. (" & String.Format("{0:0.00}", percentual) & "%)"
                Application.DoEvents()
                ' The database folder is handled apart: only .MDB entries are considered.
                If pDiretorio.IndexOf(remoteBD) > -1 Then
                    If linha.ToUpper.EndsWith(".MDB") Then
                        Dim sArquivoFTP As String = ""
                        Dim dataArquivoFTP As Date = Nothing, DataHoraArquivoFTP As String = ""
                        ' Split on a single space leaves an empty entry between the two spaces of
                        ' the listing, so the time lands at index 2.
                        Dim partesLinha() As String = linha.Split(" ")
                        Dim partesData() As String = partesLinha(0).Split("-")
                        ' Date parts are reordered from month-day-year into day/month/year. CDate
                        ' then parses the result using the current culture, so a day-first culture
                        ' is assumed.
                        DataHoraArquivoFTP = partesData(1) & "/" & partesData(0) & "/" & partesData(2)
                        DataHoraArquivoFTP = DataHoraArquivoFTP & " " & partesLinha(2)
                        DataHoraArquivoFTP = String.Format("{0:dd/MM/yyyy HH:mm}", CDate(DataHoraArquivoFTP))
                        dataArquivoFTP = CDate(DataHoraArquivoFTP)
                        ' Builds the relative path. For "/Bin/", Split("/") gives "", "Bin", "",
                        ' so index 2 is empty and the result is "/x.dll". Prefixed with "/Bin/"
                        ' that gives "/Bin//x.dll", which collapses to "/Bin/x.dll".
                        sArquivoFTP = pDiretorio.Split("/")(2) & "/" & linha.Substring(39, linha.Length - 39).Trim
                        sArquivoFTP = pDiretorio & sArquivoFTP
                        sArquivoFTP = sArquivoFTP.Replace("//", "/")
                        ' Freshness is judged against the installed database file, but the archive
                        ' form of that name is what gets queued for download.
                        Dim novoArquivoFTP As String = sArquivoFTP.Replace("HumDBIni77.mdb", "HumDBIni.RAR")
                        If fArquivoSistemaDesatualizado(sArquivoFTP, dataArquivoFTP) Then
                            lstArquivosDownload.Items.Add(novoArquivoFTP)
                        End If
                    End If
                Else
                    ' Skips entries containing ".cnx", "Resumo.txt", ".zip", ".rar" or ".jpg"
                    ' anywhere in the line. The test is case-sensitive.
                    If linha.IndexOf(".cnx") < 0 And linha.IndexOf("Resumo.txt") < 0 And linha.IndexOf(".zip") < 0 And linha.IndexOf(".rar") < 0 And linha.IndexOf(".jpg") < 0 Then
                        Dim sArquivoFTP As String = ""
                        Dim dataArquivoFTP As Date = Nothing, DataHoraArquivoFTP As String = ""
                        Dim partesLinha() As String = linha.Split(" ")
                        Dim partesData() As String = partesLinha(0).Split("-")
                        DataHoraArquivoFTP = partesData(1) & "/" & partesData(0) & "/" & partesData(2)
                        DataHoraArquivoFTP = DataHoraArquivoFTP & " " & partesLinha(2)
                        DataHoraArquivoFTP = String.Format("{0:dd/MM/yyyy HH:mm}", CDate(DataHoraArquivoFTP))
                        dataArquivoFTP = CDate(DataHoraArquivoFTP)
                        sArquivoFTP = pDiretorio.Split("/")(2) & "/" & linha.Substring(39, linha.Length - 39).Trim
                        sArquivoFTP = pDiretorio & sArquivoFTP
                        sArquivoFTP = sArquivoFTP.Replace("//", "/")
                        If fArquivoSistemaDesatualizado(sArquivoFTP, dataArquivoFTP) Then
                            lstArquivosDownload.Items.Add(sArquivoFTP)
                        End If
                    End If
                End If
            Loop

            ' Streams are closed only on the success path. When an exception occurs they are left
            ' to the runtime.
            reader.Close()
            responseStream.Close()
            response.Close()
        Catch ex As Exception
            mCancela = True
            lblMensagem.Text = "Falha ao verificar as atualizações! Tente novamente mais tarde."
            setaPic(crPic.picErro)
            btnDownload.Visible = False
            btnAdiar.Text = "Fechar"
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the local copy is missing or older than the server time, False when it is
    ''' equal or newer, and also False on any error. The local time is cut to whole minutes to match
    ''' the listing's precision. Runs during the Shown check, before folders are renamed, so it
    ''' reads the live files.
    ''' </summary>
    Private Function fArquivoSistemaDesatualizado(ByVal sArquivoFTP As String, ByVal pDataArquivoFTP As Date) As Boolean
        Try
            ' Maps the remote relative path onto the install. "C:\App" plus "\" plus "/Bin/x.dll"
            ' gives "C:\App\/Bin/x.dll". Slashes become backslashes ("C:\App\\Bin\x.dll"), and
            ' doubles collapse to "C:\App\Bin\x.dll".
            Dim strArquivoSistema As String = (DirSistema & IIf(Not DirSistema.EndsWith("\"), "\", "") & sArquivoFTP).Replace("/", "\").Replace("\\", "\").Replace("//", "/")
            Dim DataHoraArquivoSistema As Date = Nothing
            If System.IO.File.Exists(strArquivoSistema) Then
                ' Formatting to "dd/MM/yyyy HH:mm" and converting the text back to a Date drops
                ' the seconds. The parse back follows the current culture, like the server date in
                ' ListaArquivosFTP.
                DataHoraArquivoSistema = String.Format("{0:dd/MM/yyyy HH:mm}", System.IO.File.GetLastWriteTime(strArquivoSistema))

                ' CompareTo returns -1 only when the local time is earlier, so equal times are not
                ' downloaded again.
                If DataHoraArquivoSistema.CompareTo(pDataArquivoFTP) = -1 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Downloads one queued file into the staging tree on the worker thread and reports progress
    ''' through Me.Invoke. Returns False on a request failure, an exception or cancellation;
    ''' BackgroundWorker1_DoWork then records the file as failed.
    ''' </summary>
    Private Function baixarArquivo(ByVal sArquivoFTP As String) As Boolean
        Dim response As FtpWebResponse = Nothing
        Dim fs As FileStream = Nothing
        Try

            '/**** EXECUTA O DOWNLOAD POR BACKGROUND ***/
            Dim strArquivoTemp As String = (DirSistemaTemp & IIf(Not DirSistemaTemp.EndsWith("\"), "\", "") & sArquivoFTP).Replace("/", "\").Replace("\\", "\")
            ' The leading slash makes "//Bin/x.dll", which Replace collapses to "/Bin/x.dll"
            ' before it is appended to host.
            Dim remoteFile As String = "/" & sArquivoFTP
            Dim enderecoFtp As String = host & remoteFile.Replace("//", "/")
            whereToSave = strArquivoTemp
            Dim fileLength As Long = GetSizeFile(enderecoFtp)
            Dim request As FtpWebRequest
            Try
                ' Removes a leftover copy from an earlier attempt. Errors are ignored because
                ' FileMode.Create overwrites the file anyway.
                While System.IO.File.Exists(strArquivoTemp)
                    System.IO.File.Delete(strArquivoTemp)
                End While
            Catch ex As Exception
            End Try

            System.Windows.Forms.Application.DoEvents()
            request = DirectCast(WebRequest.Create(enderecoFtp), FtpWebRequest)

            Try
                request.Credentials = New NetworkCredential(user, pwd)
                request.KeepAlive = True
                request.UseBinary = True
                request.Method = WebRequestMethods.Ftp.DownloadFile
                Application.DoEvents()
                response = request.GetResponse
                Application.DoEvents()
            Catch ex As Exception
                Dim safeDownloadError As DownloadErrorSafe = New DownloadErrorSafe(AddressOf DownloadError)
                ' Reports the failure on the UI thread, then returns False without creating the
                ' local file.
                Me.Invoke(safeDownloadError, True)
                Return False
            End Try

            Dim changeSafeTexts As ChangeTextsSafe = New ChangeTextsSafe(AddressOf ChangeTexts)
            ' Resets the labels and bar before the first chunk arrives.
            Me.Invoke(changeSafeTexts, fileLength, 0, 0, 0)

            fs = New FileStream(whereToSave, FileMode.Create)
            ' Kept as Object so the first read can be detected with IsNothing. Later additions are
            ' late-bound integer sums.
            Dim total As Object = Nothing 'we've read nothing so far
            Dim sw As Stopwatch = New Stopwatch()
            Dim speed As Double = -1
            Dim index As Integer = 0
            ' Reads in 4096-byte chunks until the stream reports 0 bytes or cancellation is
            ' requested.
            Do 'until the BackgroundWorker is cancelled

                'If BackgroundWorker cancelled
                If Me.BackgroundWorker1.CancellationPending Then
                    Exit Do 'Loop terminates here
                End If

                'start the stop watch for speed calculation
                sw.Start()

                'read the next 4 KB
                Dim readBuffer(4095) As Byte
                Dim currentReadLength As Object = response.GetResponseStream.Read(readBuffer, 0, readBuffer.Length)

                'increment total
                If IsNothing(total) Then
                    total = currentReadLength 'first pass, total is nothing
                Else
                    total += currentReadLength 'increment total
                End If

                ' Integer share of the known size: 8192 of 16384 bytes gives 50. An unknown size
                ' (0) always reports 0.
                Dim percent As Short = If(fileLength > 0, total * 100 / fileLength, 0) 'calculate percentage
                'report
                Me.Invoke(changeSafeTexts, fileLength, total, percent, speed) 'update gui


                If currentReadLength = 0 Then
                    Exit Do 'Loop terminates here
                End If

                'write the read 4 KB to the file
                fs.Write(readBuffer, 0, currentReadLength)

                'stop the stopwatch
                sw.Stop()
                index += 1 'increment index
                If index >= 5 Then
                    ' Every fifth chunk, the speed is estimated as five full buffers over the
                    ' elapsed seconds. For example, 20480 bytes in 0.5 s gives 40960 B/s, shown as
                    ' 40 KB/s.
                    speed = (readBuffer.Length * 5) / (sw.ElapsedMilliseconds / 1000)
                    sw.Reset() 'reset the stopwatch for recalculation
                    index = 0 'reset the index so it stays in sync with the stopwatch
                End If

            Loop

            'close the output stream
            Try
                ' Closing is best-effort. The response itself is always closed in Finally.
                fs.Close()
                response.GetResponseStream.Close()
            Catch ex As Exception
            Finally
                response.Close()
                response = Nothing
                request = Nothing
            End Try


            ' On cancellation the partial file is left in Temp, and fLimpaTemp later deletes the
            ' whole tree.
            If BackgroundWorker1.CancellationPending Then

                Dim safeDownloadComplete As DownloadCompleteSafe =
                                       New DownloadCompleteSafe(AddressOf DownloadComplete)
                Me.Invoke(safeDownloadComplete, True)
                Return False
            End If

            Dim downloadCompleteSafe2 As DownloadCompleteSafe =
                                       New DownloadCompleteSafe(AddressOf DownloadComplete)
            Me.Invoke(downloadCompleteSafe2, False)
        Catch ex As Exception
            Try
                If Not IsNothing(fs) Then fs.Close()
                If Not IsNothing(response) Then response.Close()
            Catch
            End Try
            Return False
        End Try

        Return True
    End Function

#End Region

#Region "Background - Download"
    ''' <summary>
    ''' Downloads every queued file in list order. For each one, it first names the file in the
    ''' detail list and advances the overall bar, then downloads it. Failures are collected rather
    ''' than stopping the loop.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork _
                   (ByVal sender As System.Object, _
                    ByVal e As System.ComponentModel.DoWorkEventArgs) _
                    Handles BackgroundWorker1.DoWork

        For Each sArquivoAtualizar As String In lstArquivosDownload.Items

            'If BackgroundWorker cancelled
            If Me.BackgroundWorker1.CancellationPending Then

                Dim safeAtualizacaoTerminada _
                As New AtualizacaoTerminadaSafe _
                      (AddressOf AtualizacaoTerminada)
                Me.Invoke(safeAtualizacaoTerminada, True)

                Exit For 'exit the loop 
            End If

            Dim safeFileComplete As FileCompleteSafe =
                                 New FileCompleteSafe(AddressOf FileComplete)
            Me.Invoke(safeFileComplete, sArquivoAtualizar)

            Dim safeIncrementaPercent As IncrementaPercentSafe = New IncrementaPercentSafe(AddressOf IncrementaPercentGeral)
            Me.Invoke(safeIncrementaPercent)
            ' A False result covers both failures and a cancelled transfer. Any entry here makes
            ' AtualizacaoTerminada skip installation.
            If Not baixarArquivo(sArquivoAtualizar) Then
                lstArquivosFalha.Items.Add(sArquivoAtualizar)
            End If

        Next

        ' Runs after the loop whether it finished or broke out on cancel. This produces the second
        ' call after a cancel.
        Dim atualizacaoTerminadaSafe2 _
                   As New AtualizacaoTerminadaSafe _
                          (AddressOf AtualizacaoTerminada)
        Me.Invoke(atualizacaoTerminadaSafe2, False)

    End Sub
#End Region

#Region "Controles / Load / Shown"
    ''' <summary>
    ''' Shows exactly one of the seven status pictures and hides the others. All seven share one
    ''' location, set by inicializaControles.
    ''' </summary>
    Private Sub setaPic(ByVal pic As crPic)
        Select Case pic
            Case crPic.picUpdate
                picUpdate.Visible = True
                picOk.Visible = False
                picErro.Visible = False
                picUpdating.Visible = False
                picInfo.Visible = False
                picNoCnx.Visible = False
                picServerOff.Visible = False
            Case crPic.picOk
                picUpdate.Visible = False
                picOk.Visible = True
                picErro.Visible = False
                picUpdating.Visible = False
                picInfo.Visible = False
                picNoCnx.Visible = False
                picServerOff.Visible = False
            Case crPic.picErro
                picUpdate.Visible = False
                picOk.Visible = False
                picErro.Visible = True
                picUpdating.Visible = False
                picInfo.Visible = False
                picNoCnx.Visible = False
                picServerOff.Visible = False
            Case crPic.picUpdating
                picUpdate.Visible = False
                picOk.Visible = False
                picErro.Visible = False
                picUpdating.Visible = True
                picInfo.Visible = False
                picNoCnx.Visible = False
                picServerOff.Visible = False
            Case crPic.picInfo
                picUpdate.Visible = False
                picOk.Visible = False
                picErro.Visible = False
                picUpdating.Visible = False
                picInfo.Visible = True
                picNoCnx.Visible = False
                picServerOff.Visible = False
            Case crPic.picNoCnx
                picUpdate.Visible = False
                picOk.Visible = False
                picErro.Visible = False
                picUpdating.Visible = False
                picInfo.Visible = False
                picNoCnx.Visible = True
                picServerOff.Visible = False
            Case crPic.picServerOff
                picUpdate.Visible = False
                picOk.Visible = False
                picErro.Visible = False
                picUpdating.Visible = False
                picInfo.Visible = False
                picNoCnx.Visible = False
                picServerOff.Visible = True
        End Select
    End Sub
    Public Enum crPic
        picUpdate = 0
        picOk = 1
        picErro = 2
        picUpdating = 3
        picInfo = 4
        picNoCnx = 5
        picServerOff = 6
    End Enum

    ''' <summary>
    ''' Runs the start-up checks in order: internet, update server, install folders from the
    ''' registry. Each failure sets ErroInicializacao, shows the reason, leaves only a close button
    ''' and stops. When all pass, it restores any "_" folders left by an interrupted earlier run and
    ''' flags that through ErroAtualizacaoAnterior.
    ''' </summary>
    Private Sub mainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblMensagem.Text = "Inicializando..."
        setaPic(crPic.picUpdating)
        Try
            Call inicializaControles()
            setaPic(crPic.picUpdate)
            '/*** TESTA CONEXÃO INICIAL COM AS UNIDADES ***/
            If Not VerificaConexao_TcpSocket() Then
                ErroInicializacao = True
                lblMensagem.Text = "Verifique sua conexão com a internet!"
                setaPic(crPic.picNoCnx)
                btnDownload.Visible = False
                btnAdiar.Text = "Fechar"
                Exit Sub
            End If
            If Not VerificaConexao_Ftp() Then
                ErroInicializacao = True
                lblMensagem.Text = "O servidor de atualização do Humanus está indisponível!" & vbNewLine & "Por favor, tente novamente mais tarde"
                setaPic(crPic.picServerOff)
                btnDownload.Visible = False
                btnAdiar.Text = "Fechar"
                Exit Sub
            End If

            '/*** TESTA INICIALIZACAO DA APLICACAO E DIRETORIOS INICIAIS ***/
            Dim pReg As Microsoft.Win32.RegistryKey
            ' Tries the 32-bit registry view first, then the native key, read-only.
            pReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Humanus\8.0\Aplicativo", False)
            If IsNothing(pReg) Then pReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Humanus\8.0\Aplicativo", False)
            If Not IsNothing(pReg) Then
                DirSistema = pReg.GetValue("DirSistema")
                DirComp = pReg.GetValue("DirComp")
                If DirSistema = "" OrElse DirComp = "" OrElse Not System.IO.Directory.Exists(DirSistema) Or Not System.IO.Directory.Exists(DirComp) Then
                    ErroInicializacao = True
                    MessageBox.Show("Diretório do Humanus não encontrado! Por favor, verifique as permissões do sistema Humanus.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    lblMensagem.Text = "O sistema não conseguiu completar a atualização."
                    btnDownload.Enabled = False
                    btnAdiar.Text = "Fechar"
                    setaPic(crPic.picErro)
                    Exit Sub
                End If
            Else
                ErroInicializacao = True
                MessageBox.Show("Diretório do Humanus não encontrado! Por favor, verifique as permissões do sistema Humanus.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lblMensagem.Text = "O sistema não conseguiu completar a atualização."
                btnDownload.Enabled = False
                btnAdiar.Text = "Fechar"
                setaPic(crPic.picErro)
                Exit Sub
            End If
            Dim strDirSistema As String = ""
            strDirSistema = DirSistema & IIf(DirSistema.EndsWith("\"), "", "\")
            ' An underscore folder means a previous update stopped midway. The folder is renamed
            ' back, and the flag makes mainForm_Shown run the check without needing a command-line
            ' argument.
            If System.IO.Directory.Exists(strDirSistema & "Bin_") Then
                ErroAtualizacaoAnterior = True
                My.Computer.FileSystem.RenameDirectory(strDirSistema & "Bin_", "Bin")
            End If
            If System.IO.Directory.Exists(strDirSistema & "Help_") Then
                ErroAtualizacaoAnterior = True
                My.Computer.FileSystem.RenameDirectory(strDirSistema & "Help_", "Help")
            End If
            If System.IO.Directory.Exists(strDirSistema & "Relats_") Then
                ErroAtualizacaoAnterior = True
                My.Computer.FileSystem.RenameDirectory(strDirSistema & "Relats_", "Relats")
            End If
            If System.IO.Directory.Exists(strDirSistema & "BD_") Then
                ErroAtualizacaoAnterior = True
                My.Computer.FileSystem.RenameDirectory(strDirSistema & "BD_", "BD")
            End If
            If System.IO.Directory.Exists(strDirSistema & "Docs_") Then
                ErroAtualizacaoAnterior = True
                My.Computer.FileSystem.RenameDirectory(strDirSistema & "Docs_", "Docs")
            End If

            lblMensagem.Text = "Existem atualizações do sistema. Deseja baixar e instalar agora?"
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Aviso Load", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Reached only when the Try block completes or throws. The early Exit Sub paths leave
        ' DirSistemaTemp empty.
        DirSistemaTemp = DirSistema
        DirSistemaTemp &= IIf(DirSistema.EndsWith("\") = False, "\", "") & "Temp\"
    End Sub

    ''' <summary>
    ''' Restores the compact layout: 400 by 154 pixels, docked 5 pixels from the bottom-right of the
    ''' working area. It also replaces both internal lists with new empty ones. btnAdiar shares
    ''' btnCancel's position because only one of the two is shown at a time.
    ''' </summary>
    Private Sub inicializaControles()

        lblProcessado.Text = ""
        lblTotal.Text = ""
        btnCancel.Visible = False
        btnCancel.Location = New System.Drawing.Point(290, 69)
        btnDownload.Visible = True
        btnDownload.Location = New System.Drawing.Point(190, 69)
        btnAdiar.Visible = True
        btnAdiar.Location = btnCancel.Location
        btnDetalhes.Visible = False
        btnDetalhes.Location = New System.Drawing.Point(190, 69)
        btnDetalhes.Text = "&Ver detalhes"

        lstArquivosFalha = New ListBox
        lstArquivosDownload = New ListBox

        lstPreview.Visible = False
        lstPreview.Location = New System.Drawing.Point(12, 48)
        ProgressBar1.Visible = False
        ProgressBar1.Location = New System.Drawing.Point(12, 150)
        ProgressBarGeral.Visible = False
        ProgressBarGeral.Location = New System.Drawing.Point(11, 50)

        picOk.Location = New System.Drawing.Point(11, 30)
        picErro.Location = picOk.Location
        picUpdate.Location = picOk.Location
        picInfo.Location = picOk.Location
        picUpdating.Location = picOk.Location
        picNoCnx.Location = picOk.Location
        picServerOff.Location = picOk.Location

        Me.Size = New System.Drawing.Size(400, 154)
        Me.Location = New Point(My.Computer.Screen.WorkingArea.Width - (Me.Width) - 5, My.Computer.Screen.WorkingArea.Height - (Me.Height) - 5)
    End Sub

    ''' <summary>
    ''' While the worker runs, this only requests cancellation; cleanup happens when the worker
    ''' calls AtualizacaoTerminada with True. Otherwise it calls fReverteAtualizacao directly, which
    ''' needs the "_" folders to exist.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If MessageBox.Show("Deseja realmente cancelar a atualização?", "Aviso", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            If BackgroundWorker1.IsBusy Then
                lblMensagem.Text = "Aguarde! Cancelando atualização.."
                setaPic(crPic.picInfo)
                BackgroundWorker1.CancelAsync()
            Else
                If Not fReverteAtualizacao() Then
                    setaPic(crPic.picErro)
                    lblMensagem.Text = "Falha na atualização! Tente novamente mais tarde."
                    MessageBox.Show("Não foi possível reverter a atualização! Tente novamente mais tarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                lblMensagem.Text = "Atualização cancelada pelo usuário!"
                setaPic(crPic.picInfo)
                Application.DoEvents()
            End If
            inicializaControles()
            Application.DoEvents()
            lblProcessado.Text = ""
            lblTotal.Text = ""
        End If
    End Sub

    Private Sub BtnAdiar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdiar.Click
        ' Setting the flag stops a listing loop still in progress before the form closes.
        mCancela = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Toggles the detail view. The form grows by 116 pixels (154 to 270) and moves up by the same
    ''' amount, so its bottom edge stays put.
    ''' </summary>
    Private Sub BtnDetalhes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetalhes.Click
        If lstPreview.Visible Then
            btnDetalhes.Text = "&Ver detalhes"
            lstPreview.Visible = False
            btnCancel.Location = New System.Drawing.Point(290, 69)
            btnDetalhes.Location = New System.Drawing.Point(190, 69)
            ProgressBar1.Visible = False
            ProgressBarGeral.Location = New System.Drawing.Point(11, 50)
            Me.Top = Me.Top + 116
            Me.Size = New System.Drawing.Size(400, 154)
        Else
            btnDetalhes.Text = "&Ocultar detalhes"
            lstPreview.Visible = True
            btnCancel.Location = New System.Drawing.Point(290, 185)
            btnDetalhes.Location = New System.Drawing.Point(189, 185)
            ProgressBar1.Visible = True
            ProgressBarGeral.Location = New System.Drawing.Point(12, 166)
            Me.Top = Me.Top - 116
            Me.Size = New System.Drawing.Size(400, 270)
        End If
    End Sub

    Private Sub mainForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If btnCancel.Visible Then
            ' An OK-only message box never returns None, so closing is refused whenever btnCancel
            ' is visible, that is, during a download.
            If MessageBox.Show("Atualização em andamento! Necessário aguardar o término ou cancelar a atualização.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) <> Windows.Forms.DialogResult.None Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub mainForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Appending "" turns the command-line text into a plain string so Trim can be called on
        ' it.
        Dim sComando As String = Command() & ""

        Application.DoEvents()
        Try
            ' In a normal run, with no debugger and no recovered interruption, a command-line
            ' argument is required. Without one the window only shows a hint and stops. A
            ' recovered interruption or an attached debugger skips that requirement and starts
            ' checking straight away.
            If Not ErroAtualizacaoAnterior And Not System.Diagnostics.Debugger.IsAttached Then
                If sComando.Trim = "" Then
                    If Not ErroInicializacao Then
                        lblMensagem.Text = "Nenhum problema encontrado!" & vbNewLine & "Para atualizar o sistema, execute a ferramenta pelo Navegador."
                        setaPic(crPic.picInfo)
                    End If
                    btnDownload.Visible = False
                    btnAdiar.Text = "Fechar"
                    Exit Sub
                End If
                If ErroInicializacao Then Exit Sub
            Else
                If ErroInicializacao Then
                    Exit Sub
                End If
                btnAdiar.Text = "Fechar"
                btnDownload.Visible = False
                setaPic(crPic.picUpdating)
                lstPreview.Items.Clear()
                lstArquivosDownload.Items.Clear()
                Application.DoEvents()
                ProgressBarGeral.Visible = True
                Application.DoEvents()
            End If
            lblMensagem.Text = "Aguarde! Verificando atualizações na BIN..."
            ' Folders are checked in this fixed order. mCancela, set by a listing failure or by
            ' BtnAdiar_Click, stops the remaining checks.
            Call ListaArquivosFTP(remoteBIN)
            If mCancela Then Exit Sub
            lblMensagem.Text = "Aguarde! Verificando atualizações na Help..."
            Call ListaArquivosFTP(remoteHelp)
            If mCancela Then Exit Sub
            lblMensagem.Text = "Aguarde! Verificando atualizações na Relats..."
            Call ListaArquivosFTP(remoteRelats)
            If mCancela Then Exit Sub
            lblMensagem.Text = "Aguarde! Verificando atualizações na BD..."
            Call ListaArquivosFTP(remoteBD)
            If mCancela Then Exit Sub
            lblMensagem.Text = "Aguarde! Verificando atualizações na Docs..."
            Call ListaArquivosFTP(remoteDocs)
            If mCancela Then Exit Sub
            Application.DoEvents()
            ProgressBarGeral.Visible = False
            lblProcessado.Text = ""
            lblTotal.Text = ""
            Application.DoEvents()
            lblMensagem.Text = "Existem atualizações do sistema. Deseja baixar e instalar agora?"
            setaPic(crPic.picUpdate)
            btnDownload.Visible = True
            btnAdiar.Text = "Mais tarde"
            ' An empty queue means every local file is current, so the download offer is replaced
            ' by an up-to-date message.
            If lstArquivosDownload.Items.Count = 0 Then
                lblMensagem.Text = "O sistema Humanus está atualizado."
                btnDownload.Visible = False
                btnAdiar.Text = "Fechar"
                setaPic(crPic.picOk)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Aviso Shown", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub
#End Region

#Region "UnRar"
    ''' <summary>
    ''' Starts Rar.exe from "&lt;destino&gt;BD\" with the X command to extract caminhoOrigem into
    ''' destino, then returns immediately. fAtualizaSistema polls the returned process until it
    ''' exits. destino must end with a backslash for the executable path to be formed correctly.
    ''' </summary>
    Private Function UnRar(ByVal destino As String, ByVal caminhoOrigem As String) As Diagnostics.Process
        Dim caminhoRar As String = destino & "BD\Rar.exe"
        Dim prms As String = " X " & """" & caminhoOrigem & """" & " " & """" & destino & """"
        Dim psi As ProcessStartInfo = New ProcessStartInfo()

        psi.UseShellExecute = True
        psi.FileName = caminhoRar
        psi.Arguments = prms
        psi.WorkingDirectory = destino
        Dim processoRar As Process = New Diagnostics.Process()
        processoRar.StartInfo = psi
        processoRar.Start()
        Return processoRar

    End Function
#End Region

End Class
