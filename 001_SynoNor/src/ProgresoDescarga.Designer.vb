<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgresoDescarga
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
        Me.panDownloader = New System.Windows.Forms.Panel()
        Me.lblDescargado = New System.Windows.Forms.Label()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.lblPercent = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.panDownloader.SuspendLayout()
        Me.SuspendLayout()
        '
        'panDownloader
        '
        Me.panDownloader.Controls.Add(Me.lblDescargado)
        Me.panDownloader.Controls.Add(Me.pBar)
        Me.panDownloader.Controls.Add(Me.lblPercent)
        Me.panDownloader.Controls.Add(Me.Label5)
        Me.panDownloader.Controls.Add(Me.btnCancel)
        Me.panDownloader.Location = New System.Drawing.Point(12, 12)
        Me.panDownloader.Name = "panDownloader"
        Me.panDownloader.Size = New System.Drawing.Size(549, 79)
        Me.panDownloader.TabIndex = 31
        '
        'lblDescargado
        '
        Me.lblDescargado.AutoSize = True
        Me.lblDescargado.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblDescargado.Location = New System.Drawing.Point(437, 83)
        Me.lblDescargado.Name = "lblDescargado"
        Me.lblDescargado.Size = New System.Drawing.Size(0, 17)
        Me.lblDescargado.TabIndex = 27
        Me.lblDescargado.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pBar
        '
        Me.pBar.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.pBar.Location = New System.Drawing.Point(163, 6)
        Me.pBar.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(277, 23)
        Me.pBar.TabIndex = 23
        '
        'lblPercent
        '
        Me.lblPercent.AutoSize = True
        Me.lblPercent.Font = New System.Drawing.Font("Segoe UI Semibold", 12.0!, System.Drawing.FontStyle.Bold)
        Me.lblPercent.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.lblPercent.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPercent.Location = New System.Drawing.Point(446, 1)
        Me.lblPercent.Name = "lblPercent"
        Me.lblPercent.Size = New System.Drawing.Size(46, 28)
        Me.lblPercent.TabIndex = 24
        Me.lblPercent.Text = "0 %"
        Me.lblPercent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label5.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.Label5.Location = New System.Drawing.Point(5, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(151, 17)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Progreso de Descarga"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label5.UseMnemonic = False
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!)
        Me.btnCancel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnCancel.Location = New System.Drawing.Point(226, 43)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(142, 29)
        Me.btnCancel.TabIndex = 25
        Me.btnCancel.Text = "Cancelar"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'ProgresoDescarga
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(580, 121)
        Me.ControlBox = False
        Me.Controls.Add(Me.panDownloader)
        Me.Name = "ProgresoDescarga"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Descarga en curso"
        Me.panDownloader.ResumeLayout(False)
        Me.panDownloader.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents panDownloader As System.Windows.Forms.Panel
    Friend WithEvents lblDescargado As System.Windows.Forms.Label
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents lblPercent As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
