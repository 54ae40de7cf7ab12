<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSIMMIX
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSIMMIX))
        Me.btnClose = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnInstall = New System.Windows.Forms.Label()
        Me.btnProxy = New System.Windows.Forms.Label()
        Me.PBHeader = New System.Windows.Forms.PictureBox()
        Me.Fbd = New System.Windows.Forms.FolderBrowserDialog()
        Me.grpProgress = New System.Windows.Forms.GroupBox()
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PBHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(101, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.btnClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnClose.Image = My.Resources.Resources.Actions_window_close_icon
        Me.btnClose.Location = New System.Drawing.Point(449, 3)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(24, 24)
        Me.btnClose.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.btnClose.TabIndex = 98
        Me.btnClose.TabStop = False
        Me.btnClose.Visible = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.Image = My.Resources.Resources.logo_msi_transparente_400x178
        Me.PictureBox1.Location = New System.Drawing.Point(134, 71)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(339, 125)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 97
        Me.PictureBox1.TabStop = False
        '
        'btnInstall
        '
        Me.btnInstall.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnInstall.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnInstall.Font = New System.Drawing.Font("Lucida Sans Unicode", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnInstall.ForeColor = System.Drawing.Color.White
        Me.btnInstall.Image = My.Resources.Resources.Download_icon
        Me.btnInstall.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnInstall.Location = New System.Drawing.Point(12, 95)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(116, 35)
        Me.btnInstall.TabIndex = 96
        Me.btnInstall.Text = "Instalar"
        Me.btnInstall.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnProxy
        '
        Me.btnProxy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnProxy.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnProxy.Font = New System.Drawing.Font("Lucida Sans Unicode", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProxy.ForeColor = System.Drawing.Color.White
        Me.btnProxy.Image = CType(resources.GetObject("btnProxy.Image"), System.Drawing.Image)
        Me.btnProxy.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnProxy.Location = New System.Drawing.Point(12, 150)
        Me.btnProxy.Name = "btnProxy"
        Me.btnProxy.Size = New System.Drawing.Size(103, 35)
        Me.btnProxy.TabIndex = 95
        Me.btnProxy.Text = "Proxy "
        Me.btnProxy.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'PBHeader
        '
        Me.PBHeader.Image = My.Resources.Resources.login_01
        Me.PBHeader.Location = New System.Drawing.Point(1, 3)
        Me.PBHeader.Name = "PBHeader"
        Me.PBHeader.Size = New System.Drawing.Size(472, 70)
        Me.PBHeader.TabIndex = 92
        Me.PBHeader.TabStop = False
        '
        'Fbd
        '
        Me.Fbd.RootFolder = System.Environment.SpecialFolder.MyComputer
        '
        'grpProgress
        '
        Me.grpProgress.Location = New System.Drawing.Point(26, 96)
        Me.grpProgress.Name = "grpProgress"
        Me.grpProgress.Size = New System.Drawing.Size(80, 76)
        Me.grpProgress.TabIndex = 99
        Me.grpProgress.TabStop = False
        Me.grpProgress.Visible = False
        '
        'frmSIMMIX
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(475, 194)
        Me.Controls.Add(Me.grpProgress)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnInstall)
        Me.Controls.Add(Me.btnProxy)
        Me.Controls.Add(Me.PBHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSIMMIX"
        Me.Opacity = 0R
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SIMMIX®"
        CType(Me.btnClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PBHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PBHeader As System.Windows.Forms.PictureBox
    Friend WithEvents btnProxy As System.Windows.Forms.Label
    Friend WithEvents btnInstall As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnClose As System.Windows.Forms.PictureBox
    Friend WithEvents Fbd As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents grpProgress As System.Windows.Forms.GroupBox
End Class
