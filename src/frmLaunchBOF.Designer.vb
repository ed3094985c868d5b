<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLaunchBOF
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLaunchBOF))
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblVersionT = New System.Windows.Forms.Label()
        Me.lblAviso = New System.Windows.Forms.Label()
        Me.pbLaun = New System.Windows.Forms.ProgressBar()
        Me.btnAct = New C1.Win.C1Input.C1Button()
        Me.btnTarde = New C1.Win.C1Input.C1Button()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblFavor = New System.Windows.Forms.Label()
        Me.lblUsuario = New System.Windows.Forms.Label()
        Me.lblArea = New System.Windows.Forms.Label()
        Me.txtUsuario = New System.Windows.Forms.TextBox()
        Me.cmbArea = New System.Windows.Forms.ComboBox()
        Me.btnAceptar = New C1.Win.C1Input.C1Button()
        Me.bgwDescarga = New System.ComponentModel.BackgroundWorker()
        Me.lblInformacion = New System.Windows.Forms.Label()
        Me.lblRazonSocial = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Font = New System.Drawing.Font("Calibri", 10.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.Color.White
        Me.lblVersion.Location = New System.Drawing.Point(17, 23)
        Me.lblVersion.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(62, 18)
        Me.lblVersion.TabIndex = 0
        Me.lblVersion.Text = "Versión: "
        '
        'lblVersionT
        '
        Me.lblVersionT.AutoSize = True
        Me.lblVersionT.BackColor = System.Drawing.Color.Transparent
        Me.lblVersionT.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionT.ForeColor = System.Drawing.Color.White
        Me.lblVersionT.Location = New System.Drawing.Point(70, 23)
        Me.lblVersionT.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblVersionT.Name = "lblVersionT"
        Me.lblVersionT.Size = New System.Drawing.Size(0, 17)
        Me.lblVersionT.TabIndex = 1
        '
        'lblAviso
        '
        Me.lblAviso.AutoSize = True
        Me.lblAviso.BackColor = System.Drawing.Color.Transparent
        Me.lblAviso.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAviso.ForeColor = System.Drawing.Color.White
        Me.lblAviso.Location = New System.Drawing.Point(17, 265)
        Me.lblAviso.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblAviso.Name = "lblAviso"
        Me.lblAviso.Size = New System.Drawing.Size(148, 17)
        Me.lblAviso.TabIndex = 2
        Me.lblAviso.Text = "Existe una actualización"
        Me.lblAviso.Visible = False
        '
        'pbLaun
        '
        Me.pbLaun.Location = New System.Drawing.Point(20, 340)
        Me.pbLaun.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.pbLaun.Name = "pbLaun"
        Me.pbLaun.Size = New System.Drawing.Size(242, 21)
        Me.pbLaun.TabIndex = 3
        Me.pbLaun.Visible = False
        '
        'btnAct
        '
        Me.btnAct.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnAct.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAct.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAct.ForeColor = System.Drawing.Color.White
        Me.btnAct.Location = New System.Drawing.Point(20, 284)
        Me.btnAct.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnAct.Name = "btnAct"
        Me.btnAct.Size = New System.Drawing.Size(242, 22)
        Me.btnAct.TabIndex = 4
        Me.btnAct.Text = "ACTUALIZAR"
        Me.btnAct.UseVisualStyleBackColor = False
        Me.btnAct.Visible = False
        '
        'btnTarde
        '
        Me.btnTarde.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnTarde.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTarde.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTarde.ForeColor = System.Drawing.Color.White
        Me.btnTarde.Location = New System.Drawing.Point(20, 311)
        Me.btnTarde.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnTarde.Name = "btnTarde"
        Me.btnTarde.Size = New System.Drawing.Size(242, 24)
        Me.btnTarde.TabIndex = 5
        Me.btnTarde.Text = "DESCARGAR MAS TARDE"
        Me.btnTarde.UseVisualStyleBackColor = False
        Me.btnTarde.Visible = False
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblInfo.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInfo.ForeColor = System.Drawing.Color.White
        Me.lblInfo.Location = New System.Drawing.Point(17, 84)
        Me.lblInfo.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(80, 17)
        Me.lblInfo.TabIndex = 6
        Me.lblInfo.Text = "Información"
        '
        'lblFavor
        '
        Me.lblFavor.AutoSize = True
        Me.lblFavor.BackColor = System.Drawing.Color.Transparent
        Me.lblFavor.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFavor.ForeColor = System.Drawing.Color.White
        Me.lblFavor.Location = New System.Drawing.Point(17, 84)
        Me.lblFavor.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblFavor.Name = "lblFavor"
        Me.lblFavor.Size = New System.Drawing.Size(227, 17)
        Me.lblFavor.TabIndex = 7
        Me.lblFavor.Text = "Favor de ingresar los siguentes datos"
        '
        'lblUsuario
        '
        Me.lblUsuario.AutoSize = True
        Me.lblUsuario.BackColor = System.Drawing.Color.Transparent
        Me.lblUsuario.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUsuario.ForeColor = System.Drawing.Color.White
        Me.lblUsuario.Location = New System.Drawing.Point(17, 110)
        Me.lblUsuario.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblUsuario.Name = "lblUsuario"
        Me.lblUsuario.Size = New System.Drawing.Size(60, 17)
        Me.lblUsuario.TabIndex = 8
        Me.lblUsuario.Text = "Nombre:"
        '
        'lblArea
        '
        Me.lblArea.AutoSize = True
        Me.lblArea.BackColor = System.Drawing.Color.Transparent
        Me.lblArea.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblArea.ForeColor = System.Drawing.Color.White
        Me.lblArea.Location = New System.Drawing.Point(17, 154)
        Me.lblArea.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblArea.Name = "lblArea"
        Me.lblArea.Size = New System.Drawing.Size(39, 17)
        Me.lblArea.TabIndex = 9
        Me.lblArea.Text = "Area:"
        '
        'txtUsuario
        '
        Me.txtUsuario.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtUsuario.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsuario.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.txtUsuario.Location = New System.Drawing.Point(20, 130)
        Me.txtUsuario.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.txtUsuario.Name = "txtUsuario"
        Me.txtUsuario.Size = New System.Drawing.Size(242, 22)
        Me.txtUsuario.TabIndex = 10
        '
        'cmbArea
        '
        Me.cmbArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbArea.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbArea.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.cmbArea.FormattingEnabled = True
        Me.cmbArea.Location = New System.Drawing.Point(20, 173)
        Me.cmbArea.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.cmbArea.Name = "cmbArea"
        Me.cmbArea.Size = New System.Drawing.Size(242, 22)
        Me.cmbArea.TabIndex = 11
        '
        'btnAceptar
        '
        Me.btnAceptar.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAceptar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnAceptar.Location = New System.Drawing.Point(20, 214)
        Me.btnAceptar.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.Size = New System.Drawing.Size(242, 22)
        Me.btnAceptar.TabIndex = 12
        Me.btnAceptar.Text = "ACEPTAR"
        Me.btnAceptar.UseVisualStyleBackColor = True
        '
        'bgwDescarga
        '
        '
        'lblInformacion
        '
        Me.lblInformacion.AutoSize = True
        Me.lblInformacion.BackColor = System.Drawing.Color.Transparent
        Me.lblInformacion.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInformacion.ForeColor = System.Drawing.Color.White
        Me.lblInformacion.Location = New System.Drawing.Point(16, 110)
        Me.lblInformacion.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblInformacion.Name = "lblInformacion"
        Me.lblInformacion.Size = New System.Drawing.Size(0, 17)
        Me.lblInformacion.TabIndex = 13
        '
        'lblRazonSocial
        '
        Me.lblRazonSocial.AutoSize = True
        Me.lblRazonSocial.BackColor = System.Drawing.Color.Transparent
        Me.lblRazonSocial.Font = New System.Drawing.Font("Calibri", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRazonSocial.ForeColor = System.Drawing.Color.White
        Me.lblRazonSocial.Location = New System.Drawing.Point(16, 41)
        Me.lblRazonSocial.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblRazonSocial.Name = "lblRazonSocial"
        Me.lblRazonSocial.Size = New System.Drawing.Size(0, 17)
        Me.lblRazonSocial.TabIndex = 15
        '
        'frmLaunchBOF
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(25, Byte), Integer), CType(CType(78, Byte), Integer), CType(CType(184, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(280, 397)
        Me.Controls.Add(Me.lblRazonSocial)
        Me.Controls.Add(Me.lblInformacion)
        Me.Controls.Add(Me.btnAceptar)
        Me.Controls.Add(Me.cmbArea)
        Me.Controls.Add(Me.txtUsuario)
        Me.Controls.Add(Me.lblArea)
        Me.Controls.Add(Me.lblUsuario)
        Me.Controls.Add(Me.lblFavor)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.btnTarde)
        Me.Controls.Add(Me.btnAct)
        Me.Controls.Add(Me.pbLaun)
        Me.Controls.Add(Me.lblAviso)
        Me.Controls.Add(Me.lblVersionT)
        Me.Controls.Add(Me.lblVersion)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.Name = "frmLaunchBOF"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ANT"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblVersionT As System.Windows.Forms.Label
    Friend WithEvents lblAviso As System.Windows.Forms.Label
    Friend WithEvents pbLaun As System.Windows.Forms.ProgressBar
    Friend WithEvents btnAct As C1.Win.C1Input.C1Button
    Friend WithEvents btnTarde As C1.Win.C1Input.C1Button
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents lblFavor As System.Windows.Forms.Label
    Friend WithEvents lblUsuario As System.Windows.Forms.Label
    Friend WithEvents lblArea As System.Windows.Forms.Label
    Friend WithEvents txtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents cmbArea As System.Windows.Forms.ComboBox
    Friend WithEvents btnAceptar As C1.Win.C1Input.C1Button
    Private WithEvents bgwDescarga As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblInformacion As System.Windows.Forms.Label
    Friend WithEvents lblRazonSocial As System.Windows.Forms.Label

End Class
