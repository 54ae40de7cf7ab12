<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProxy
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ChkProxy = New System.Windows.Forms.CheckBox()
        Me.GrAcceso = New System.Windows.Forms.GroupBox()
        Me.btnProbar = New System.Windows.Forms.Button()
        Me.btnGuardar = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.grpConfManual = New System.Windows.Forms.GroupBox()
        Me.GrPassword = New System.Windows.Forms.GroupBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.GrUsuario = New System.Windows.Forms.GroupBox()
        Me.TxtUser = New System.Windows.Forms.TextBox()
        Me.GrDominio = New System.Windows.Forms.GroupBox()
        Me.txtDominio = New System.Windows.Forms.TextBox()
        Me.GrPort = New System.Windows.Forms.GroupBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.GcUrl = New System.Windows.Forms.GroupBox()
        Me.txtUrl = New System.Windows.Forms.TextBox()
        Me.ChkProxyDefecto = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GrAcceso.SuspendLayout()
        Me.grpConfManual.SuspendLayout()
        Me.GrPassword.SuspendLayout()
        Me.GrUsuario.SuspendLayout()
        Me.GrDominio.SuspendLayout()
        Me.GrPort.SuspendLayout()
        Me.GcUrl.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ChkProxy
        '
        Me.ChkProxy.AutoSize = True
        Me.ChkProxy.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChkProxy.Location = New System.Drawing.Point(10, 2)
        Me.ChkProxy.Name = "ChkProxy"
        Me.ChkProxy.Size = New System.Drawing.Size(105, 20)
        Me.ChkProxy.TabIndex = 1
        Me.ChkProxy.Text = "¿Use proxy?"
        Me.ChkProxy.UseVisualStyleBackColor = True
        '
        'GrAcceso
        '
        Me.GrAcceso.Controls.Add(Me.grpConfManual)
        Me.GrAcceso.Controls.Add(Me.ChkProxyDefecto)
        Me.GrAcceso.Controls.Add(Me.PictureBox1)
        Me.GrAcceso.Font = New System.Drawing.Font("Arial Narrow", 9.75!, System.Drawing.FontStyle.Bold)
        Me.GrAcceso.Location = New System.Drawing.Point(12, 29)
        Me.GrAcceso.Name = "GrAcceso"
        Me.GrAcceso.Size = New System.Drawing.Size(385, 272)
        Me.GrAcceso.TabIndex = 2
        Me.GrAcceso.TabStop = False
        Me.GrAcceso.Text = "Proxy data"
        '
        'btnProbar
        '
        Me.btnProbar.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.btnProbar.Image = My.Resources.Resources.btnProbar_Image
        Me.btnProbar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnProbar.Location = New System.Drawing.Point(205, 311)
        Me.btnProbar.Name = "btnProbar"
        Me.btnProbar.Size = New System.Drawing.Size(93, 36)
        Me.btnProbar.TabIndex = 7
        Me.btnProbar.Text = "Test      "
        Me.btnProbar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnProbar.UseVisualStyleBackColor = True
        '
        'btnGuardar
        '
        Me.btnGuardar.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.btnGuardar.Image = My.Resources.Resources.btnGuardar_Image
        Me.btnGuardar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnGuardar.Location = New System.Drawing.Point(304, 311)
        Me.btnGuardar.Name = "btnGuardar"
        Me.btnGuardar.Size = New System.Drawing.Size(93, 36)
        Me.btnGuardar.TabIndex = 6
        Me.btnGuardar.Text = "Save      "
        Me.btnGuardar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnGuardar.UseVisualStyleBackColor = True
        '
        'btnCancelar
        '
        Me.btnCancelar.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold)
        Me.btnCancelar.Image = My.Resources.Resources.btnCancelar_Image
        Me.btnCancelar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCancelar.Location = New System.Drawing.Point(12, 311)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(93, 36)
        Me.btnCancelar.TabIndex = 5
        Me.btnCancelar.Text = "Cancel  "
        Me.btnCancelar.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCancelar.UseVisualStyleBackColor = True
        '
        'grpConfManual
        '
        Me.grpConfManual.Controls.Add(Me.GrPassword)
        Me.grpConfManual.Controls.Add(Me.GrUsuario)
        Me.grpConfManual.Controls.Add(Me.GrDominio)
        Me.grpConfManual.Controls.Add(Me.GrPort)
        Me.grpConfManual.Controls.Add(Me.GcUrl)
        Me.grpConfManual.Location = New System.Drawing.Point(138, 53)
        Me.grpConfManual.Name = "grpConfManual"
        Me.grpConfManual.Size = New System.Drawing.Size(236, 203)
        Me.grpConfManual.TabIndex = 4
        Me.grpConfManual.TabStop = False
        Me.grpConfManual.Text = "Configuración manual"
        '
        'GrPassword
        '
        Me.GrPassword.Controls.Add(Me.txtPassword)
        Me.GrPassword.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.GrPassword.Location = New System.Drawing.Point(121, 150)
        Me.GrPassword.Name = "GrPassword"
        Me.GrPassword.Size = New System.Drawing.Size(109, 43)
        Me.GrPassword.TabIndex = 3
        Me.GrPassword.TabStop = False
        Me.GrPassword.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPassword.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.txtPassword.Location = New System.Drawing.Point(3, 16)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(103, 21)
        Me.txtPassword.TabIndex = 0
        '
        'GrUsuario
        '
        Me.GrUsuario.Controls.Add(Me.TxtUser)
        Me.GrUsuario.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.GrUsuario.Location = New System.Drawing.Point(6, 150)
        Me.GrUsuario.Name = "GrUsuario"
        Me.GrUsuario.Size = New System.Drawing.Size(112, 43)
        Me.GrUsuario.TabIndex = 2
        Me.GrUsuario.TabStop = False
        Me.GrUsuario.Text = "User"
        '
        'TxtUser
        '
        Me.TxtUser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtUser.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.TxtUser.Location = New System.Drawing.Point(3, 16)
        Me.TxtUser.Name = "TxtUser"
        Me.TxtUser.Size = New System.Drawing.Size(106, 21)
        Me.TxtUser.TabIndex = 0
        '
        'GrDominio
        '
        Me.GrDominio.Controls.Add(Me.txtDominio)
        Me.GrDominio.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.GrDominio.Location = New System.Drawing.Point(68, 83)
        Me.GrDominio.Name = "GrDominio"
        Me.GrDominio.Size = New System.Drawing.Size(162, 43)
        Me.GrDominio.TabIndex = 2
        Me.GrDominio.TabStop = False
        Me.GrDominio.Text = "Domain"
        '
        'txtDominio
        '
        Me.txtDominio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDominio.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.txtDominio.Location = New System.Drawing.Point(3, 16)
        Me.txtDominio.Name = "txtDominio"
        Me.txtDominio.Size = New System.Drawing.Size(156, 21)
        Me.txtDominio.TabIndex = 0
        '
        'GrPort
        '
        Me.GrPort.Controls.Add(Me.txtPort)
        Me.GrPort.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.GrPort.Location = New System.Drawing.Point(6, 83)
        Me.GrPort.Name = "GrPort"
        Me.GrPort.Size = New System.Drawing.Size(60, 43)
        Me.GrPort.TabIndex = 1
        Me.GrPort.TabStop = False
        Me.GrPort.Text = "Port"
        '
        'txtPort
        '
        Me.txtPort.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtPort.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.txtPort.Location = New System.Drawing.Point(3, 16)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(54, 21)
        Me.txtPort.TabIndex = 0
        '
        'GcUrl
        '
        Me.GcUrl.Controls.Add(Me.txtUrl)
        Me.GcUrl.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.GcUrl.Location = New System.Drawing.Point(6, 34)
        Me.GcUrl.Name = "GcUrl"
        Me.GcUrl.Size = New System.Drawing.Size(224, 43)
        Me.GcUrl.TabIndex = 0
        Me.GcUrl.TabStop = False
        Me.GcUrl.Text = "Ur or ip"
        '
        'txtUrl
        '
        Me.txtUrl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUrl.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.txtUrl.Location = New System.Drawing.Point(3, 16)
        Me.txtUrl.Name = "txtUrl"
        Me.txtUrl.Size = New System.Drawing.Size(218, 21)
        Me.txtUrl.TabIndex = 0
        '
        'ChkProxyDefecto
        '
        Me.ChkProxyDefecto.AutoSize = True
        Me.ChkProxyDefecto.Font = New System.Drawing.Font("Arial Narrow", 9.75!, System.Drawing.FontStyle.Bold)
        Me.ChkProxyDefecto.Location = New System.Drawing.Point(136, 26)
        Me.ChkProxyDefecto.Name = "ChkProxyDefecto"
        Me.ChkProxyDefecto.Size = New System.Drawing.Size(162, 20)
        Me.ChkProxyDefecto.TabIndex = 3
        Me.ChkProxyDefecto.Text = "¿Usar proxy por defecto?"
        Me.ChkProxyDefecto.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.GrAcceso_ContentImage
        Me.PictureBox1.Location = New System.Drawing.Point(6, 59)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(128, 128)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'frmProxy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(408, 359)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnProbar)
        Me.Controls.Add(Me.GrAcceso)
        Me.Controls.Add(Me.btnGuardar)
        Me.Controls.Add(Me.ChkProxy)
        Me.Controls.Add(Me.btnCancelar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmProxy"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Configurarion access"
        Me.GrAcceso.ResumeLayout(False)
        Me.GrAcceso.PerformLayout()
        Me.grpConfManual.ResumeLayout(False)
        Me.GrPassword.ResumeLayout(False)
        Me.GrPassword.PerformLayout()
        Me.GrUsuario.ResumeLayout(False)
        Me.GrUsuario.PerformLayout()
        Me.GrDominio.ResumeLayout(False)
        Me.GrDominio.PerformLayout()
        Me.GrPort.ResumeLayout(False)
        Me.GrPort.PerformLayout()
        Me.GcUrl.ResumeLayout(False)
        Me.GcUrl.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ChkProxy As System.Windows.Forms.CheckBox
    Friend WithEvents GrAcceso As System.Windows.Forms.GroupBox
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents grpConfManual As System.Windows.Forms.GroupBox
    Friend WithEvents GrPassword As System.Windows.Forms.GroupBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents GrUsuario As System.Windows.Forms.GroupBox
    Friend WithEvents TxtUser As System.Windows.Forms.TextBox
    Friend WithEvents GrDominio As System.Windows.Forms.GroupBox
    Friend WithEvents txtDominio As System.Windows.Forms.TextBox
    Friend WithEvents GrPort As System.Windows.Forms.GroupBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents GcUrl As System.Windows.Forms.GroupBox
    Friend WithEvents txtUrl As System.Windows.Forms.TextBox
    Friend WithEvents ChkProxyDefecto As System.Windows.Forms.CheckBox
    Friend WithEvents btnProbar As System.Windows.Forms.Button
    Friend WithEvents btnGuardar As System.Windows.Forms.Button
End Class
