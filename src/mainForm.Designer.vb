<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainForm
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainForm))
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.btnDownload = New System.Windows.Forms.Button
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.btnCancel = New System.Windows.Forms.Button
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.lblMensagem = New System.Windows.Forms.Label
        Me.pbDetalhe = New System.Windows.Forms.PictureBox
        Me.lblTotal = New System.Windows.Forms.Label
        Me.lblProcessado = New System.Windows.Forms.Label
        Me.btnAdiar = New System.Windows.Forms.Button
        Me.lstPreview = New System.Windows.Forms.ListBox
        Me.ProgressBarGeral = New System.Windows.Forms.ProgressBar
        Me.btnDetalhes = New System.Windows.Forms.Button
        Me.picUpdate = New System.Windows.Forms.PictureBox
        Me.picErro = New System.Windows.Forms.PictureBox
        Me.picOk = New System.Windows.Forms.PictureBox
        Me.picUpdating = New System.Windows.Forms.PictureBox
        Me.picInfo = New System.Windows.Forms.PictureBox
        Me.picNoCnx = New System.Windows.Forms.PictureBox
        Me.picServerOff = New System.Windows.Forms.PictureBox
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbDetalhe, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picUpdate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picErro, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picOk, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picUpdating, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picInfo, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picNoCnx, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picServerOff, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(8, 145)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(127, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Velocidade de download:"
        Me.Label2.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 124)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(108, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Tamanho do arquivo:"
        Me.Label3.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(405, 150)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(370, 13)
        Me.ProgressBar1.TabIndex = 3
        Me.ProgressBar1.Visible = False
        '
        'btnDownload
        '
        Me.btnDownload.Location = New System.Drawing.Point(190, 69)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(96, 23)
        Me.btnDownload.TabIndex = 5
        Me.btnDownload.Text = "&Atualizar agora"
        Me.btnDownload.UseVisualStyleBackColor = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Title = "Where do you want to save the file?"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(290, 69)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(92, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "&Cancelar"
        Me.btnCancel.UseVisualStyleBackColor = True
        Me.btnCancel.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(821, 26)
        Me.PictureBox1.TabIndex = 11
        Me.PictureBox1.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.White
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(8, 5)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(235, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Atualização automática do Humanus 8.0"
        '
        'lblMensagem
        '
        Me.lblMensagem.AutoSize = True
        Me.lblMensagem.BackColor = System.Drawing.SystemColors.Control
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMensagem.Location = New System.Drawing.Point(32, 31)
        Me.lblMensagem.Name = "lblMensagem"
        Me.lblMensagem.Size = New System.Drawing.Size(309, 13)
        Me.lblMensagem.TabIndex = 14
        Me.lblMensagem.Text = "Existem atualizações do sistema. Deseja baixar e instalar agora?"
        '
        'pbDetalhe
        '
        Me.pbDetalhe.BackColor = System.Drawing.Color.WhiteSmoke
        Me.pbDetalhe.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pbDetalhe.Location = New System.Drawing.Point(0, 265)
        Me.pbDetalhe.Name = "pbDetalhe"
        Me.pbDetalhe.Size = New System.Drawing.Size(821, 20)
        Me.pbDetalhe.TabIndex = 15
        Me.pbDetalhe.TabStop = False
        '
        'lblTotal
        '
        Me.lblTotal.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblTotal.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblTotal.Location = New System.Drawing.Point(109, 267)
        Me.lblTotal.Name = "lblTotal"
        Me.lblTotal.Size = New System.Drawing.Size(267, 15)
        Me.lblTotal.TabIndex = 19
        Me.lblTotal.Text = "de"
        '
        'lblProcessado
        '
        Me.lblProcessado.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblProcessado.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblProcessado.Location = New System.Drawing.Point(10, 267)
        Me.lblProcessado.Name = "lblProcessado"
        Me.lblProcessado.Size = New System.Drawing.Size(95, 15)
        Me.lblProcessado.TabIndex = 18
        Me.lblProcessado.Text = "....."
        '
        'btnAdiar
        '
        Me.btnAdiar.Location = New System.Drawing.Point(12, 224)
        Me.btnAdiar.Name = "btnAdiar"
        Me.btnAdiar.Size = New System.Drawing.Size(92, 23)
        Me.btnAdiar.TabIndex = 20
        Me.btnAdiar.Text = "&Mais tarde"
        Me.btnAdiar.UseVisualStyleBackColor = True
        '
        'lstPreview
        '
        Me.lstPreview.FormattingEnabled = True
        Me.lstPreview.Location = New System.Drawing.Point(405, 48)
        Me.lstPreview.Name = "lstPreview"
        Me.lstPreview.Size = New System.Drawing.Size(370, 95)
        Me.lstPreview.TabIndex = 21
        Me.lstPreview.Visible = False
        '
        'ProgressBarGeral
        '
        Me.ProgressBarGeral.Location = New System.Drawing.Point(405, 166)
        Me.ProgressBarGeral.Name = "ProgressBarGeral"
        Me.ProgressBarGeral.Size = New System.Drawing.Size(370, 13)
        Me.ProgressBarGeral.TabIndex = 22
        Me.ProgressBarGeral.Visible = False
        '
        'btnDetalhes
        '
        Me.btnDetalhes.Location = New System.Drawing.Point(117, 224)
        Me.btnDetalhes.Name = "btnDetalhes"
        Me.btnDetalhes.Size = New System.Drawing.Size(96, 23)
        Me.btnDetalhes.TabIndex = 23
        Me.btnDetalhes.Text = "&Ver Detalhes"
        Me.btnDetalhes.UseVisualStyleBackColor = True
        Me.btnDetalhes.Visible = False
        '
        'picUpdate
        '
        Me.picUpdate.Image = CType(resources.GetObject("picUpdate.Image"), System.Drawing.Image)
        Me.picUpdate.Location = New System.Drawing.Point(11, 95)
        Me.picUpdate.Name = "picUpdate"
        Me.picUpdate.Size = New System.Drawing.Size(18, 18)
        Me.picUpdate.TabIndex = 24
        Me.picUpdate.TabStop = False
        Me.picUpdate.Visible = False
        '
        'picErro
        '
        Me.picErro.Image = CType(resources.GetObject("picErro.Image"), System.Drawing.Image)
        Me.picErro.Location = New System.Drawing.Point(35, 95)
        Me.picErro.Name = "picErro"
        Me.picErro.Size = New System.Drawing.Size(18, 18)
        Me.picErro.TabIndex = 25
        Me.picErro.TabStop = False
        Me.picErro.Visible = False
        '
        'picOk
        '
        Me.picOk.Image = CType(resources.GetObject("picOk.Image"), System.Drawing.Image)
        Me.picOk.Location = New System.Drawing.Point(59, 95)
        Me.picOk.Name = "picOk"
        Me.picOk.Size = New System.Drawing.Size(18, 18)
        Me.picOk.TabIndex = 26
        Me.picOk.TabStop = False
        Me.picOk.Visible = False
        '
        'picUpdating
        '
        Me.picUpdating.Image = CType(resources.GetObject("picUpdating.Image"), System.Drawing.Image)
        Me.picUpdating.Location = New System.Drawing.Point(86, 95)
        Me.picUpdating.Name = "picUpdating"
        Me.picUpdating.Size = New System.Drawing.Size(18, 18)
        Me.picUpdating.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picUpdating.TabIndex = 27
        Me.picUpdating.TabStop = False
        Me.picUpdating.Visible = False
        '
        'picInfo
        '
        Me.picInfo.Image = CType(resources.GetObject("picInfo.Image"), System.Drawing.Image)
        Me.picInfo.Location = New System.Drawing.Point(110, 95)
        Me.picInfo.Name = "picInfo"
        Me.picInfo.Size = New System.Drawing.Size(18, 18)
        Me.picInfo.TabIndex = 28
        Me.picInfo.TabStop = False
        Me.picInfo.Visible = False
        '
        'picNoCnx
        '
        Me.picNoCnx.Image = CType(resources.GetObject("picNoCnx.Image"), System.Drawing.Image)
        Me.picNoCnx.Location = New System.Drawing.Point(134, 95)
        Me.picNoCnx.Name = "picNoCnx"
        Me.picNoCnx.Size = New System.Drawing.Size(18, 18)
        Me.picNoCnx.TabIndex = 29
        Me.picNoCnx.TabStop = False
        Me.picNoCnx.Visible = False
        '
        'picServerOff
        '
        Me.picServerOff.Image = CType(resources.GetObject("picServerOff.Image"), System.Drawing.Image)
        Me.picServerOff.Location = New System.Drawing.Point(158, 95)
        Me.picServerOff.Name = "picServerOff"
        Me.picServerOff.Size = New System.Drawing.Size(18, 18)
        Me.picServerOff.TabIndex = 30
        Me.picServerOff.TabStop = False
        Me.picServerOff.Visible = False
        '
        'mainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(821, 285)
        Me.Controls.Add(Me.picServerOff)
        Me.Controls.Add(Me.picNoCnx)
        Me.Controls.Add(Me.picInfo)
        Me.Controls.Add(Me.picUpdating)
        Me.Controls.Add(Me.picOk)
        Me.Controls.Add(Me.picErro)
        Me.Controls.Add(Me.picUpdate)
        Me.Controls.Add(Me.btnDetalhes)
        Me.Controls.Add(Me.ProgressBarGeral)
        Me.Controls.Add(Me.lstPreview)
        Me.Controls.Add(Me.btnAdiar)
        Me.Controls.Add(Me.lblTotal)
        Me.Controls.Add(Me.lblProcessado)
        Me.Controls.Add(Me.pbDetalhe)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "mainForm"
        Me.Text = "Humanus 8.0 - Atualizador"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbDetalhe, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picUpdate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picErro, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picOk, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picUpdating, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picInfo, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picNoCnx, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picServerOff, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDownload As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    Friend WithEvents pbDetalhe As System.Windows.Forms.PictureBox
    Friend WithEvents lblTotal As System.Windows.Forms.Label
    Friend WithEvents lblProcessado As System.Windows.Forms.Label
    Friend WithEvents btnAdiar As System.Windows.Forms.Button
    Friend WithEvents lstPreview As System.Windows.Forms.ListBox
    Friend WithEvents ProgressBarGeral As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDetalhes As System.Windows.Forms.Button
    Friend WithEvents picUpdate As System.Windows.Forms.PictureBox
    Friend WithEvents picErro As System.Windows.Forms.PictureBox
    Friend WithEvents picOk As System.Windows.Forms.PictureBox
    Friend WithEvents picUpdating As System.Windows.Forms.PictureBox
    Friend WithEvents picInfo As System.Windows.Forms.PictureBox
    Friend WithEvents picNoCnx As System.Windows.Forms.PictureBox
    Friend WithEvents picServerOff As System.Windows.Forms.PictureBox

End Class
