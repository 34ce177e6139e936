<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.FixOCX = New System.Windows.Forms.Button()
        Me.AnyDesk = New System.Windows.Forms.Button()
        Me.AgregarIP = New System.Windows.Forms.Button()
        Me.lblProtocolo = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblIPPublica = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.bWorker = New System.ComponentModel.BackgroundWorker()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRcontabToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRsueldosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRventasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRabaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRstockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HVRdocsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MostrarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OcultarToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SalirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbBanner = New System.Windows.Forms.PictureBox()
        Me.btnDocs = New System.Windows.Forms.Button()
        Me.btnVentas = New System.Windows.Forms.Button()
        Me.btnStock = New System.Windows.Forms.Button()
        Me.btnAba = New System.Windows.Forms.Button()
        Me.btnSueldos = New System.Windows.Forms.Button()
        Me.btnContab = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.pbBanner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.LightSeaGreen
        Me.Panel1.Controls.Add(Me.lblProtocolo)
        Me.Panel1.Controls.Add(Me.lblVersion)
        Me.Panel1.Controls.Add(Me.lblIPPublica)
        Me.Panel1.Location = New System.Drawing.Point(-4, 385)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(226, 24)
        Me.Panel1.TabIndex = 46
        '
        'FixOCX
        '
        Me.FixOCX.BackColor = System.Drawing.Color.Transparent
        Me.FixOCX.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.FixOCX.Cursor = System.Windows.Forms.Cursors.Hand
        Me.FixOCX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FixOCX.ForeColor = System.Drawing.Color.Transparent
        Me.FixOCX.Image = My.Resources.Resources.technical_support_icon
        Me.FixOCX.Location = New System.Drawing.Point(164, 346)
        Me.FixOCX.Name = "FixOCX"
        Me.FixOCX.Size = New System.Drawing.Size(37, 37)
        Me.FixOCX.TabIndex = 50
        Me.ToolTip1.SetToolTip(Me.FixOCX, "Reparar OCX")
        Me.FixOCX.UseVisualStyleBackColor = False
        '
        'AnyDesk
        '
        Me.AnyDesk.BackColor = System.Drawing.Color.Transparent
        Me.AnyDesk.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AnyDesk.Cursor = System.Windows.Forms.Cursors.Hand
        Me.AnyDesk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AnyDesk.ForeColor = System.Drawing.Color.Transparent
        Me.AnyDesk.Image = My.Resources.Resources.anydesk_icon_146231
        Me.AnyDesk.Location = New System.Drawing.Point(17, 346)
        Me.AnyDesk.Name = "AnyDesk"
        Me.AnyDesk.Size = New System.Drawing.Size(37, 37)
        Me.AnyDesk.TabIndex = 48
        Me.ToolTip1.SetToolTip(Me.AnyDesk, "AnyDesk")
        Me.AnyDesk.UseVisualStyleBackColor = False
        '
        'AgregarIP
        '
        Me.AgregarIP.AccessibleName = "Agregar IP a lista blanca"
        Me.AgregarIP.BackColor = System.Drawing.Color.Transparent
        Me.AgregarIP.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.AgregarIP.Cursor = System.Windows.Forms.Cursors.Hand
        Me.AgregarIP.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AgregarIP.ForeColor = System.Drawing.Color.Transparent
        Me.AgregarIP.Image = My.Resources.Resources.agregar_ip_lista_blanca
        Me.AgregarIP.Location = New System.Drawing.Point(90, 346)
        Me.AgregarIP.Name = "AgregarIP"
        Me.AgregarIP.Size = New System.Drawing.Size(37, 37)
        Me.AgregarIP.TabIndex = 49
        Me.ToolTip1.SetToolTip(Me.AgregarIP, "Agregar IP a lista blanca")
        Me.AgregarIP.UseVisualStyleBackColor = False
        '
        'lblProtocolo
        '
        Me.lblProtocolo.AutoSize = True
        Me.lblProtocolo.BackColor = System.Drawing.Color.Transparent
        Me.lblProtocolo.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblProtocolo.Location = New System.Drawing.Point(13, 3)
        Me.lblProtocolo.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblProtocolo.Name = "lblProtocolo"
        Me.lblProtocolo.Size = New System.Drawing.Size(41, 13)
        Me.lblProtocolo.TabIndex = 38
        Me.lblProtocolo.Text = "HTTPS"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.2!)
        Me.lblVersion.ForeColor = System.Drawing.Color.White
        Me.lblVersion.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblVersion.Location = New System.Drawing.Point(169, 2)
        Me.lblVersion.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(48, 13)
        Me.lblVersion.TabIndex = 37
        Me.lblVersion.Text = "v1.1.3.0"
        '
        'lblIPPublica
        '
        Me.lblIPPublica.AutoEllipsis = True
        Me.lblIPPublica.BackColor = System.Drawing.Color.Transparent
        Me.lblIPPublica.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.6!)
        Me.lblIPPublica.ForeColor = System.Drawing.Color.White
        Me.lblIPPublica.Location = New System.Drawing.Point(58, 2)
        Me.lblIPPublica.Name = "lblIPPublica"
        Me.lblIPPublica.Size = New System.Drawing.Size(107, 14)
        Me.lblIPPublica.TabIndex = 39
        Me.lblIPPublica.Text = "IP..."
        Me.lblIPPublica.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.lblIPPublica, "IP pública IPv4 de esta conexión")
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.Transparent
        Me.btnClose.FlatAppearance.BorderSize = 0
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!)
        Me.btnClose.ForeColor = System.Drawing.SystemColors.GrayText
        Me.btnClose.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnClose.Location = New System.Drawing.Point(36, 310)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(2)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Padding = New System.Windows.Forms.Padding(1, 2, 4, 1)
        Me.btnClose.Size = New System.Drawing.Size(147, 32)
        Me.btnClose.TabIndex = 39
        Me.btnClose.Text = "Salir"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'bWorker
        '
        Me.bWorker.WorkerReportsProgress = True
        Me.bWorker.WorkerSupportsCancellation = True
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "SynoNor"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.MostrarToolStripMenuItem, Me.OcultarToolStripMenuItem, Me.ToolStripSeparator1, Me.SalirToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(116, 98)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HVRcontabToolStripMenuItem, Me.HVRsueldosToolStripMenuItem, Me.HVRventasToolStripMenuItem, Me.HVRabaToolStripMenuItem, Me.HVRstockToolStripMenuItem, Me.HVRdocsToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(115, 22)
        Me.ToolStripMenuItem1.Text = "Abrir"
        '
        'HVRcontabToolStripMenuItem
        '
        Me.HVRcontabToolStripMenuItem.Name = "HVRcontabToolStripMenuItem"
        Me.HVRcontabToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRcontabToolStripMenuItem.Text = "HVRcontab"
        '
        'HVRsueldosToolStripMenuItem
        '
        Me.HVRsueldosToolStripMenuItem.Name = "HVRsueldosToolStripMenuItem"
        Me.HVRsueldosToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRsueldosToolStripMenuItem.Text = "HVRsueldos"
        '
        'HVRventasToolStripMenuItem
        '
        Me.HVRventasToolStripMenuItem.Name = "HVRventasToolStripMenuItem"
        Me.HVRventasToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRventasToolStripMenuItem.Text = "HVRventas"
        '
        'HVRabaToolStripMenuItem
        '
        Me.HVRabaToolStripMenuItem.Name = "HVRabaToolStripMenuItem"
        Me.HVRabaToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRabaToolStripMenuItem.Text = "HVRaba"
        '
        'HVRstockToolStripMenuItem
        '
        Me.HVRstockToolStripMenuItem.Name = "HVRstockToolStripMenuItem"
        Me.HVRstockToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRstockToolStripMenuItem.Text = "HVRstock"
        '
        'HVRdocsToolStripMenuItem
        '
        Me.HVRdocsToolStripMenuItem.Name = "HVRdocsToolStripMenuItem"
        Me.HVRdocsToolStripMenuItem.Size = New System.Drawing.Size(137, 22)
        Me.HVRdocsToolStripMenuItem.Text = "HVRdocs"
        '
        'MostrarToolStripMenuItem
        '
        Me.MostrarToolStripMenuItem.Name = "MostrarToolStripMenuItem"
        Me.MostrarToolStripMenuItem.Size = New System.Drawing.Size(115, 22)
        Me.MostrarToolStripMenuItem.Text = "Mostrar"
        '
        'OcultarToolStripMenuItem
        '
        Me.OcultarToolStripMenuItem.Name = "OcultarToolStripMenuItem"
        Me.OcultarToolStripMenuItem.Size = New System.Drawing.Size(115, 22)
        Me.OcultarToolStripMenuItem.Text = "Ocultar"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(112, 6)
        '
        'SalirToolStripMenuItem
        '
        Me.SalirToolStripMenuItem.Name = "SalirToolStripMenuItem"
        Me.SalirToolStripMenuItem.Size = New System.Drawing.Size(115, 22)
        Me.SalirToolStripMenuItem.Text = "Salir"
        '
        'pbBanner
        '
        Me.pbBanner.BackColor = System.Drawing.Color.Transparent
        Me.pbBanner.Image = My.Resources.Resources.SynoNor_logo04
        Me.pbBanner.Location = New System.Drawing.Point(0, 5)
        Me.pbBanner.Margin = New System.Windows.Forms.Padding(2)
        Me.pbBanner.Name = "pbBanner"
        Me.pbBanner.Size = New System.Drawing.Size(215, 47)
        Me.pbBanner.TabIndex = 47
        Me.pbBanner.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbBanner, "SynoNor")
        '
        'btnDocs
        '
        Me.btnDocs.AutoSize = True
        Me.btnDocs.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnDocs.BackColor = System.Drawing.Color.White
        Me.btnDocs.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnDocs.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnDocs.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.btnDocs.FlatAppearance.BorderSize = 0
        Me.btnDocs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDocs.ForeColor = System.Drawing.Color.Transparent
        Me.btnDocs.Image = My.Resources.Resources.img_btn_docs_cubo_derecha
        Me.btnDocs.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnDocs.Location = New System.Drawing.Point(9, 263)
        Me.btnDocs.Margin = New System.Windows.Forms.Padding(2)
        Me.btnDocs.Name = "btnDocs"
        Me.btnDocs.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnDocs.Size = New System.Drawing.Size(194, 42)
        Me.btnDocs.TabIndex = 45
        Me.btnDocs.UseVisualStyleBackColor = False
        '
        'btnVentas
        '
        Me.btnVentas.AutoSize = True
        Me.btnVentas.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnVentas.BackColor = System.Drawing.Color.White
        Me.btnVentas.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnVentas.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnVentas.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.btnVentas.FlatAppearance.BorderSize = 0
        Me.btnVentas.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnVentas.ForeColor = System.Drawing.Color.Transparent
        Me.btnVentas.Image = My.Resources.Resources.img_btn_ventas_cubo_derecha
        Me.btnVentas.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnVentas.Location = New System.Drawing.Point(9, 141)
        Me.btnVentas.Margin = New System.Windows.Forms.Padding(2)
        Me.btnVentas.Name = "btnVentas"
        Me.btnVentas.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnVentas.Size = New System.Drawing.Size(194, 42)
        Me.btnVentas.TabIndex = 44
        Me.btnVentas.UseVisualStyleBackColor = False
        '
        'btnStock
        '
        Me.btnStock.AutoSize = True
        Me.btnStock.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnStock.BackColor = System.Drawing.Color.White
        Me.btnStock.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnStock.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnStock.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.btnStock.FlatAppearance.BorderSize = 0
        Me.btnStock.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnStock.ForeColor = System.Drawing.Color.Transparent
        Me.btnStock.Image = My.Resources.Resources.img_btn_stock_cubo_derecha
        Me.btnStock.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnStock.Location = New System.Drawing.Point(9, 222)
        Me.btnStock.Margin = New System.Windows.Forms.Padding(2)
        Me.btnStock.Name = "btnStock"
        Me.btnStock.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnStock.Size = New System.Drawing.Size(194, 42)
        Me.btnStock.TabIndex = 43
        Me.btnStock.UseVisualStyleBackColor = False
        '
        'btnAba
        '
        Me.btnAba.AutoSize = True
        Me.btnAba.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnAba.BackColor = System.Drawing.Color.White
        Me.btnAba.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnAba.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnAba.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.btnAba.FlatAppearance.BorderSize = 0
        Me.btnAba.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAba.ForeColor = System.Drawing.Color.Transparent
        Me.btnAba.Image = My.Resources.Resources.img_btn_aba_cubo_derecha
        Me.btnAba.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnAba.Location = New System.Drawing.Point(9, 182)
        Me.btnAba.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAba.Name = "btnAba"
        Me.btnAba.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnAba.Size = New System.Drawing.Size(194, 42)
        Me.btnAba.TabIndex = 42
        Me.btnAba.UseVisualStyleBackColor = False
        '
        'btnSueldos
        '
        Me.btnSueldos.AutoSize = True
        Me.btnSueldos.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnSueldos.BackColor = System.Drawing.Color.White
        Me.btnSueldos.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnSueldos.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSueldos.FlatAppearance.BorderColor = System.Drawing.Color.DimGray
        Me.btnSueldos.FlatAppearance.BorderSize = 0
        Me.btnSueldos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSueldos.ForeColor = System.Drawing.Color.Transparent
        Me.btnSueldos.Image = My.Resources.Resources.img_btn_sueldos_cubo_derecha
        Me.btnSueldos.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnSueldos.Location = New System.Drawing.Point(9, 100)
        Me.btnSueldos.Margin = New System.Windows.Forms.Padding(2)
        Me.btnSueldos.Name = "btnSueldos"
        Me.btnSueldos.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnSueldos.Size = New System.Drawing.Size(194, 42)
        Me.btnSueldos.TabIndex = 41
        Me.btnSueldos.UseVisualStyleBackColor = False
        '
        'btnContab
        '
        Me.btnContab.AutoSize = True
        Me.btnContab.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnContab.BackColor = System.Drawing.Color.White
        Me.btnContab.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.btnContab.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnContab.FlatAppearance.BorderColor = System.Drawing.Color.LightSteelBlue
        Me.btnContab.FlatAppearance.BorderSize = 0
        Me.btnContab.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnContab.ForeColor = System.Drawing.Color.Transparent
        Me.btnContab.Image = My.Resources.Resources.img_btn_contab_cubo_derecha
        Me.btnContab.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnContab.Location = New System.Drawing.Point(9, 60)
        Me.btnContab.Margin = New System.Windows.Forms.Padding(2)
        Me.btnContab.Name = "btnContab"
        Me.btnContab.Padding = New System.Windows.Forms.Padding(1, 1, 4, 1)
        Me.btnContab.Size = New System.Drawing.Size(194, 42)
        Me.btnContab.TabIndex = 40
        Me.btnContab.UseVisualStyleBackColor = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(217, 405)
        Me.Controls.Add(Me.FixOCX)
        Me.Controls.Add(Me.AnyDesk)
        Me.Controls.Add(Me.AgregarIP)
        Me.Controls.Add(Me.pbBanner)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnDocs)
        Me.Controls.Add(Me.btnVentas)
        Me.Controls.Add(Me.btnStock)
        Me.Controls.Add(Me.btnAba)
        Me.Controls.Add(Me.btnSueldos)
        Me.Controls.Add(Me.btnContab)
        Me.Controls.Add(Me.btnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.pbBanner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FixOCX As Button
    Friend WithEvents AnyDesk As Button
    Friend WithEvents AgregarIP As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblProtocolo As Label
    Friend WithEvents lblIPPublica As Label
    Friend WithEvents btnDocs As Button
    Friend WithEvents btnVentas As Button
    Friend WithEvents btnStock As Button
    Friend WithEvents btnAba As Button
    Friend WithEvents btnSueldos As Button
    Friend WithEvents btnContab As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents bWorker As ComponentModel.BackgroundWorker
    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents MostrarToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OcultarToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents SalirToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents HVRcontabToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HVRsueldosToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HVRventasToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HVRabaToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HVRstockToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents HVRdocsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents pbBanner As PictureBox
    Friend WithEvents ToolTip1 As ToolTip
End Class
