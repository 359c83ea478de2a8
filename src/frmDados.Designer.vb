<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDados
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDados))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblData = New System.Windows.Forms.Label()
        Me.lblNum = New System.Windows.Forms.Label()
        Me.Info_Nif = New System.Windows.Forms.Label()
        Me.Info_Tipo = New System.Windows.Forms.Label()
        Me.Info_Serie = New System.Windows.Forms.Label()
        Me.Ecr_DataInicial = New System.Windows.Forms.DateTimePicker()
        Me.Ecr_NumInicial = New System.Windows.Forms.NumericUpDown()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.bt_Cancel = New System.Windows.Forms.Button()
        Me.bt_previous = New System.Windows.Forms.Button()
        Me.bt_next = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.bt_executa = New System.Windows.Forms.Button()
        CType(Me.Ecr_NumInicial, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(9, 46)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(170, 20)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "NIF de entidade :"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(9, 111)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(170, 20)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Tipo de Documento :"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(9, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(170, 20)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Série :"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblData
        '
        Me.lblData.Location = New System.Drawing.Point(9, 167)
        Me.lblData.Name = "lblData"
        Me.lblData.Size = New System.Drawing.Size(170, 20)
        Me.lblData.TabIndex = 10
        Me.lblData.Text = " Data prev. do  início da Série :"
        Me.lblData.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblNum
        '
        Me.lblNum.Location = New System.Drawing.Point(9, 138)
        Me.lblNum.Name = "lblNum"
        Me.lblNum.Size = New System.Drawing.Size(170, 20)
        Me.lblNum.TabIndex = 8
        Me.lblNum.Text = "Início da numeração sequencial :"
        Me.lblNum.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Info_Nif
        '
        Me.Info_Nif.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Info_Nif.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Info_Nif.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Info_Nif.Location = New System.Drawing.Point(185, 41)
        Me.Info_Nif.Name = "Info_Nif"
        Me.Info_Nif.Size = New System.Drawing.Size(110, 28)
        Me.Info_Nif.TabIndex = 3
        Me.Info_Nif.Text = " "
        Me.Info_Nif.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Info_Tipo
        '
        Me.Info_Tipo.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Info_Tipo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Info_Tipo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Info_Tipo.Location = New System.Drawing.Point(185, 106)
        Me.Info_Tipo.Name = "Info_Tipo"
        Me.Info_Tipo.Size = New System.Drawing.Size(230, 28)
        Me.Info_Tipo.TabIndex = 7
        Me.Info_Tipo.Text = " "
        Me.Info_Tipo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Info_Serie
        '
        Me.Info_Serie.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.Info_Serie.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Info_Serie.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Info_Serie.Location = New System.Drawing.Point(185, 73)
        Me.Info_Serie.Name = "Info_Serie"
        Me.Info_Serie.Size = New System.Drawing.Size(278, 28)
        Me.Info_Serie.TabIndex = 5
        Me.Info_Serie.Text = " "
        Me.Info_Serie.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Ecr_DataInicial
        '
        Me.Ecr_DataInicial.CustomFormat = "yyyy-MM-dd"
        Me.Ecr_DataInicial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Ecr_DataInicial.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.Ecr_DataInicial.Location = New System.Drawing.Point(185, 167)
        Me.Ecr_DataInicial.Name = "Ecr_DataInicial"
        Me.Ecr_DataInicial.Size = New System.Drawing.Size(92, 20)
        Me.Ecr_DataInicial.TabIndex = 11
        '
        'Ecr_NumInicial
        '
        Me.Ecr_NumInicial.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Ecr_NumInicial.Location = New System.Drawing.Point(185, 140)
        Me.Ecr_NumInicial.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.Ecr_NumInicial.Name = "Ecr_NumInicial"
        Me.Ecr_NumInicial.Size = New System.Drawing.Size(92, 20)
        Me.Ecr_NumInicial.TabIndex = 9
        '
        'lblInfo
        '
        Me.lblInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblInfo.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.lblInfo.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo.Location = New System.Drawing.Point(74, 9)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(389, 28)
        Me.lblInfo.TabIndex = 1
        Me.lblInfo.Text = " OPERAÇÃO SÉRIES"
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMsg
        '
        Me.lblMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMsg.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.Location = New System.Drawing.Point(12, 198)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(451, 28)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.Text = " "
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bt_Cancel
        '
        Me.bt_Cancel.BackColor = System.Drawing.Color.White
        Me.bt_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bt_Cancel.Image = CType(resources.GetObject("bt_Cancel.Image"), System.Drawing.Image)
        Me.bt_Cancel.Location = New System.Drawing.Point(350, 234)
        Me.bt_Cancel.Name = "bt_Cancel"
        Me.bt_Cancel.Size = New System.Drawing.Size(113, 78)
        Me.bt_Cancel.TabIndex = 0
        Me.bt_Cancel.Text = "Cancelar"
        Me.bt_Cancel.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.bt_Cancel.UseVisualStyleBackColor = False
        '
        'bt_previous
        '
        Me.bt_previous.BackColor = System.Drawing.Color.White
        Me.bt_previous.Image = Global.SeriesAT.My.Resources.Resources.Previous
        Me.bt_previous.Location = New System.Drawing.Point(12, 234)
        Me.bt_previous.Name = "bt_previous"
        Me.bt_previous.Size = New System.Drawing.Size(92, 78)
        Me.bt_previous.TabIndex = 13
        Me.bt_previous.Text = "Série anterior"
        Me.bt_previous.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.bt_previous.UseVisualStyleBackColor = False
        '
        'bt_next
        '
        Me.bt_next.BackColor = System.Drawing.Color.White
        Me.bt_next.Image = Global.SeriesAT.My.Resources.Resources._next
        Me.bt_next.Location = New System.Drawing.Point(111, 234)
        Me.bt_next.Name = "bt_next"
        Me.bt_next.Size = New System.Drawing.Size(92, 78)
        Me.bt_next.TabIndex = 14
        Me.bt_next.Text = "Série seguinte"
        Me.bt_next.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.bt_next.UseVisualStyleBackColor = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(56, 53)
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'bt_executa
        '
        Me.bt_executa.BackColor = System.Drawing.Color.White
        Me.bt_executa.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bt_executa.Image = Global.SeriesAT.My.Resources.Resources.Series
        Me.bt_executa.Location = New System.Drawing.Point(209, 234)
        Me.bt_executa.Name = "bt_executa"
        Me.bt_executa.Size = New System.Drawing.Size(137, 78)
        Me.bt_executa.TabIndex = 15
        Me.bt_executa.Text = "Registar Série"
        Me.bt_executa.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.bt_executa.UseVisualStyleBackColor = False
        '
        'frmDados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bt_Cancel
        Me.ClientSize = New System.Drawing.Size(475, 324)
        Me.Controls.Add(Me.bt_previous)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.bt_next)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.bt_executa)
        Me.Controls.Add(Me.bt_Cancel)
        Me.Controls.Add(Me.Ecr_NumInicial)
        Me.Controls.Add(Me.Ecr_DataInicial)
        Me.Controls.Add(Me.Info_Serie)
        Me.Controls.Add(Me.Info_Tipo)
        Me.Controls.Add(Me.Info_Nif)
        Me.Controls.Add(Me.lblNum)
        Me.Controls.Add(Me.lblData)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDados"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Código de validação série"
        CType(Me.Ecr_NumInicial, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblData As System.Windows.Forms.Label
    Friend WithEvents lblNum As System.Windows.Forms.Label
    Friend WithEvents Info_Nif As System.Windows.Forms.Label
    Friend WithEvents Info_Tipo As System.Windows.Forms.Label
    Friend WithEvents Info_Serie As System.Windows.Forms.Label
    Friend WithEvents Ecr_DataInicial As System.Windows.Forms.DateTimePicker
    Friend WithEvents Ecr_NumInicial As System.Windows.Forms.NumericUpDown
    Friend WithEvents bt_Cancel As System.Windows.Forms.Button
    Friend WithEvents bt_executa As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents bt_next As System.Windows.Forms.Button
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents bt_previous As System.Windows.Forms.Button

End Class
