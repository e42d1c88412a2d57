<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CtrMapa
	Inherits System.Windows.Forms.UserControl

	'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CtrMapa))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip
        Me.Ico_ZoomWindow = New System.Windows.Forms.ToolStripButton
        Me.Ico_ZoomPrevious = New System.Windows.Forms.ToolStripButton
        Me.Ico_ZoomExtend = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.Ico_Pan = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.Ico_Seleccion = New System.Windows.Forms.ToolStripButton
        Me.Ico_Puntero = New System.Windows.Forms.ToolStripButton
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.Label_XY = New System.Windows.Forms.ToolStripStatusLabel
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ToolStrip2.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.Location = New System.Drawing.Point(0, 25)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(677, 407)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'ToolStrip2
        '
        Me.ToolStrip2.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Ico_ZoomWindow, Me.Ico_ZoomPrevious, Me.Ico_ZoomExtend, Me.ToolStripSeparator3, Me.Ico_Pan, Me.ToolStripSeparator2, Me.Ico_Seleccion, Me.Ico_Puntero})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(677, 25)
        Me.ToolStrip2.TabIndex = 1
        Me.ToolStrip2.Text = "ToolStrip2"
        '
        'Ico_ZoomWindow
        '
        Me.Ico_ZoomWindow.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_ZoomWindow.Image = CType(resources.GetObject("Ico_ZoomWindow.Image"), System.Drawing.Image)
        Me.Ico_ZoomWindow.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Ico_ZoomWindow.Name = "Ico_ZoomWindow"
        Me.Ico_ZoomWindow.Size = New System.Drawing.Size(23, 22)
        Me.Ico_ZoomWindow.Text = "&Nuevo"
        Me.Ico_ZoomWindow.ToolTipText = "Zoom Window"
        '
        'Ico_ZoomPrevious
        '
        Me.Ico_ZoomPrevious.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_ZoomPrevious.Image = CType(resources.GetObject("Ico_ZoomPrevious.Image"), System.Drawing.Image)
        Me.Ico_ZoomPrevious.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Ico_ZoomPrevious.Name = "Ico_ZoomPrevious"
        Me.Ico_ZoomPrevious.Size = New System.Drawing.Size(23, 22)
        Me.Ico_ZoomPrevious.Text = "&Abrir"
        Me.Ico_ZoomPrevious.ToolTipText = "Zoom Previo"
        '
        'Ico_ZoomExtend
        '
        Me.Ico_ZoomExtend.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_ZoomExtend.Image = CType(resources.GetObject("Ico_ZoomExtend.Image"), System.Drawing.Image)
        Me.Ico_ZoomExtend.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Ico_ZoomExtend.Name = "Ico_ZoomExtend"
        Me.Ico_ZoomExtend.Size = New System.Drawing.Size(23, 22)
        Me.Ico_ZoomExtend.Text = "&Imprimir"
        Me.Ico_ZoomExtend.ToolTipText = "Zoom Todo"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'Ico_Pan
        '
        Me.Ico_Pan.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_Pan.Image = CType(resources.GetObject("Ico_Pan.Image"), System.Drawing.Image)
        Me.Ico_Pan.Name = "Ico_Pan"
        Me.Ico_Pan.Size = New System.Drawing.Size(23, 22)
        Me.Ico_Pan.Text = "-"
        Me.Ico_Pan.ToolTipText = "Pan"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'Ico_Seleccion
        '
        Me.Ico_Seleccion.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_Seleccion.Image = CType(resources.GetObject("Ico_Seleccion.Image"), System.Drawing.Image)
        Me.Ico_Seleccion.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Ico_Seleccion.Name = "Ico_Seleccion"
        Me.Ico_Seleccion.Size = New System.Drawing.Size(23, 22)
        Me.Ico_Seleccion.ToolTipText = "Seleccionar objeto"
        '
        'Ico_Puntero
        '
        Me.Ico_Puntero.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.Ico_Puntero.Image = CType(resources.GetObject("Ico_Puntero.Image"), System.Drawing.Image)
        Me.Ico_Puntero.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.Ico_Puntero.Name = "Ico_Puntero"
        Me.Ico_Puntero.Size = New System.Drawing.Size(23, 22)
        Me.Ico_Puntero.Text = "ToolStripButton1"
        Me.Ico_Puntero.ToolTipText = "Puntero"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Label_XY})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 435)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(677, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'Label_XY
        '
        Me.Label_XY.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_XY.Name = "Label_XY"
        Me.Label_XY.Size = New System.Drawing.Size(66, 17)
        Me.Label_XY.Text = "(X= 0, Y=0)"
        '
        'CtrMapa
        '
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.ToolStrip2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Name = "CtrMapa"
        Me.Size = New System.Drawing.Size(677, 457)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents NuevoToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents AbrirToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents GuardarToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ImprimirToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CortarToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CopiarToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PegarToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AyudaToolStripButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents LabelXY As System.Windows.Forms.ToolStripLabel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents Ico_ZoomWindow As System.Windows.Forms.ToolStripButton
    Friend WithEvents Ico_ZoomPrevious As System.Windows.Forms.ToolStripButton
    Friend WithEvents Ico_ZoomExtend As System.Windows.Forms.ToolStripButton
    Friend WithEvents Ico_Pan As System.Windows.Forms.ToolStripButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents Label_XY As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Ico_Puntero As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Ico_Seleccion As System.Windows.Forms.ToolStripButton

End Class
