<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfirmPresentacion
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfirmPresentacion))
        Me.lblTituloModelo = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblPresentador = New System.Windows.Forms.Label()
        Me.lblDeclarante = New System.Windows.Forms.Label()
        Me.chkConforme = New System.Windows.Forms.CheckBox()
        Me.btnFirmaEnvio = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.lblPreproduccion = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblTituloModelo
        '
        Me.lblTituloModelo.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTituloModelo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTituloModelo.Location = New System.Drawing.Point(1, 9)
        Me.lblTituloModelo.Name = "lblTituloModelo"
        Me.lblTituloModelo.Size = New System.Drawing.Size(800, 29)
        Me.lblTituloModelo.TabIndex = 0
        Me.lblTituloModelo.Text = "Confirmación PRESENTACIÓN modelo"
        Me.lblTituloModelo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(1, 33)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(800, 29)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Para comenzar el proceso marque ""Conforme"" y pulse en ""Firmar y Enviar"""
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblPresentador
        '
        Me.lblPresentador.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPresentador.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblPresentador.Location = New System.Drawing.Point(12, 89)
        Me.lblPresentador.Name = "lblPresentador"
        Me.lblPresentador.Size = New System.Drawing.Size(789, 26)
        Me.lblPresentador.TabIndex = 2
        Me.lblPresentador.Text = "CIFPresentador - NombrePresentador"
        Me.lblPresentador.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblDeclarante
        '
        Me.lblDeclarante.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDeclarante.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblDeclarante.Location = New System.Drawing.Point(12, 115)
        Me.lblDeclarante.Name = "lblDeclarante"
        Me.lblDeclarante.Size = New System.Drawing.Size(789, 29)
        Me.lblDeclarante.TabIndex = 3
        Me.lblDeclarante.Text = "presentará la declaración de DeclaranteNIF - DeclaranteNombre"
        Me.lblDeclarante.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'chkConforme
        '
        Me.chkConforme.AutoSize = True
        Me.chkConforme.BackColor = System.Drawing.Color.White
        Me.chkConforme.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkConforme.Location = New System.Drawing.Point(135, 177)
        Me.chkConforme.Name = "chkConforme"
        Me.chkConforme.Size = New System.Drawing.Size(89, 20)
        Me.chkConforme.TabIndex = 4
        Me.chkConforme.Text = "Conforme"
        Me.chkConforme.UseVisualStyleBackColor = False
        '
        'btnFirmaEnvio
        '
        Me.btnFirmaEnvio.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnFirmaEnvio.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnFirmaEnvio.Enabled = False
        Me.btnFirmaEnvio.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFirmaEnvio.ForeColor = System.Drawing.Color.White
        Me.btnFirmaEnvio.Location = New System.Drawing.Point(12, 174)
        Me.btnFirmaEnvio.Name = "btnFirmaEnvio"
        Me.btnFirmaEnvio.Size = New System.Drawing.Size(117, 25)
        Me.btnFirmaEnvio.TabIndex = 5
        Me.btnFirmaEnvio.Text = "Firmar y Enviar"
        Me.btnFirmaEnvio.UseVisualStyleBackColor = False
        '
        'btnCancelar
        '
        Me.btnCancelar.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelar.ForeColor = System.Drawing.Color.White
        Me.btnCancelar.Location = New System.Drawing.Point(707, 174)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(83, 25)
        Me.btnCancelar.TabIndex = 6
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = False
        '
        'lblPreproduccion
        '
        Me.lblPreproduccion.AutoSize = True
        Me.lblPreproduccion.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreproduccion.ForeColor = System.Drawing.Color.Red
        Me.lblPreproduccion.Location = New System.Drawing.Point(373, 173)
        Me.lblPreproduccion.Name = "lblPreproduccion"
        Me.lblPreproduccion.Size = New System.Drawing.Size(178, 22)
        Me.lblPreproduccion.TabIndex = 7
        Me.lblPreproduccion.Text = "PREPRODUCCIÓN"
        Me.lblPreproduccion.Visible = False
        '
        'ConfirmPresentacion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(802, 217)
        Me.Controls.Add(Me.lblPreproduccion)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnFirmaEnvio)
        Me.Controls.Add(Me.chkConforme)
        Me.Controls.Add(Me.lblDeclarante)
        Me.Controls.Add(Me.lblPresentador)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblTituloModelo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConfirmPresentacion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Confirmar Presentación"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTituloModelo As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblPresentador As System.Windows.Forms.Label
    Friend WithEvents lblDeclarante As System.Windows.Forms.Label
    Friend WithEvents chkConforme As System.Windows.Forms.CheckBox
    Friend WithEvents btnFirmaEnvio As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents lblPreproduccion As System.Windows.Forms.Label
End Class
