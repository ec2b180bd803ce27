<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits DevComponents.DotNetBar.Office2007Form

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.pnTitulo = New DevComponents.DotNetBar.PanelEx()
        Me.lbVersao = New System.Windows.Forms.Label()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnTitulo.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.BalloonTipTitle = "Automatizador de processos - Control Shop .NET"
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Automatizador de processos - Control Shop .NET"
        Me.NotifyIcon1.Visible = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(6, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 48)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'pnTitulo
        '
        Me.pnTitulo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnTitulo.CanvasColor = System.Drawing.SystemColors.Control
        Me.pnTitulo.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.pnTitulo.Controls.Add(Me.lbVersao)
        Me.pnTitulo.Controls.Add(Me.PictureBox1)
        Me.pnTitulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.75!)
        Me.pnTitulo.Location = New System.Drawing.Point(10, 10)
        Me.pnTitulo.Name = "pnTitulo"
        Me.pnTitulo.Size = New System.Drawing.Size(770, 53)
        Me.pnTitulo.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(227, Byte), Integer), CType(CType(235, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.pnTitulo.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.pnTitulo.Style.BorderColor.Color = System.Drawing.Color.White
        Me.pnTitulo.Style.BorderDashStyle = System.Drawing.Drawing2D.DashStyle.Dot
        Me.pnTitulo.Style.ForeColor.Color = System.Drawing.Color.Black
        Me.pnTitulo.Style.GradientAngle = 90
        Me.pnTitulo.Style.MarginLeft = 60
        Me.pnTitulo.TabIndex = 1
        Me.pnTitulo.Text = "csReplication - Replicação de dados do Control Shop"
        '
        'lbVersao
        '
        Me.lbVersao.Dock = System.Windows.Forms.DockStyle.Right
        Me.lbVersao.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lbVersao.Location = New System.Drawing.Point(662, 0)
        Me.lbVersao.Name = "lbVersao"
        Me.lbVersao.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.lbVersao.Size = New System.Drawing.Size(108, 53)
        Me.lbVersao.TabIndex = 1
        Me.lbVersao.Text = "Versão 0.0"
        Me.lbVersao.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(191, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(790, 565)
        Me.Controls.Add(Me.pnTitulo)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(640, 480)
        Me.Name = "frmMain"
        Me.Padding = New System.Windows.Forms.Padding(0, 63, 10, 10)
        Me.Text = "csReplication"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnTitulo.ResumeLayout(False)
        Me.pnTitulo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents pnTitulo As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lbVersao As Label
End Class
