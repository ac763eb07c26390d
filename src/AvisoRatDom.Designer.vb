<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AvisoRatDom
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AvisoRatDom))
        Me.lblTituloModelo = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnAceptar = New System.Windows.Forms.Button()
        Me.btnCancelar = New System.Windows.Forms.Button()
        Me.lblPreproduccion = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDatosContribuyente = New System.Windows.Forms.Label()
        Me.rbtCertificado = New System.Windows.Forms.RadioButton()
        Me.rbtReferencia = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'lblTituloModelo
        '
        Me.lblTituloModelo.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTituloModelo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblTituloModelo.Location = New System.Drawing.Point(12, 9)
        Me.lblTituloModelo.Name = "lblTituloModelo"
        Me.lblTituloModelo.Size = New System.Drawing.Size(647, 29)
        Me.lblTituloModelo.TabIndex = 0
        Me.lblTituloModelo.Text = "Proceso de Ratificación Domicilio"
        Me.lblTituloModelo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Red
        Me.Label2.Location = New System.Drawing.Point(12, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(647, 18)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "DOMICILIO NO RATIFICADO"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnAceptar
        '
        Me.btnAceptar.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnAceptar.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnAceptar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAceptar.ForeColor = System.Drawing.Color.White
        Me.btnAceptar.Location = New System.Drawing.Point(12, 174)
        Me.btnAceptar.Name = "btnAceptar"
        Me.btnAceptar.Size = New System.Drawing.Size(117, 25)
        Me.btnAceptar.TabIndex = 5
        Me.btnAceptar.Text = "Aceptar"
        Me.btnAceptar.UseVisualStyleBackColor = False
        '
        'btnCancelar
        '
        Me.btnCancelar.BackColor = System.Drawing.Color.CornflowerBlue
        Me.btnCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancelar.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelar.ForeColor = System.Drawing.Color.White
        Me.btnCancelar.Location = New System.Drawing.Point(576, 174)
        Me.btnCancelar.Name = "btnCancelar"
        Me.btnCancelar.Size = New System.Drawing.Size(83, 25)
        Me.btnCancelar.TabIndex = 6
        Me.btnCancelar.Text = "Cancelar"
        Me.btnCancelar.UseVisualStyleBackColor = False
        '
        'lblPreproduccion
        '
        Me.lblPreproduccion.AutoSize = True
        Me.lblPreproduccion.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPreproduccion.ForeColor = System.Drawing.Color.Red
        Me.lblPreproduccion.Location = New System.Drawing.Point(253, 180)
        Me.lblPreproduccion.Name = "lblPreproduccion"
        Me.lblPreproduccion.Size = New System.Drawing.Size(154, 19)
        Me.lblPreproduccion.TabIndex = 7
        Me.lblPreproduccion.Text = "PREPRODUCCIÓN"
        Me.lblPreproduccion.Visible = False
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(12, 110)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(647, 21)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Pulse Aceptar para cargar el Servicio de ratificación de domicilios en un navegad" & _
            "or web"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtDatosContribuyente
        '
        Me.txtDatosContribuyente.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDatosContribuyente.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.txtDatosContribuyente.Location = New System.Drawing.Point(12, 38)
        Me.txtDatosContribuyente.Name = "txtDatosContribuyente"
        Me.txtDatosContribuyente.Size = New System.Drawing.Size(647, 20)
        Me.txtDatosContribuyente.TabIndex = 8
        Me.txtDatosContribuyente.Text = "XXX"
        Me.txtDatosContribuyente.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'rbtCertificado
        '
        Me.rbtCertificado.AutoSize = True
        Me.rbtCertificado.Checked = True
        Me.rbtCertificado.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbtCertificado.Location = New System.Drawing.Point(110, 134)
        Me.rbtCertificado.Name = "rbtCertificado"
        Me.rbtCertificado.Size = New System.Drawing.Size(174, 21)
        Me.rbtCertificado.TabIndex = 9
        Me.rbtCertificado.TabStop = True
        Me.rbtCertificado.Text = "Acceso por Certificado"
        Me.rbtCertificado.UseVisualStyleBackColor = True
        '
        'rbtReferencia
        '
        Me.rbtReferencia.AutoSize = True
        Me.rbtReferencia.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbtReferencia.Location = New System.Drawing.Point(393, 134)
        Me.rbtReferencia.Name = "rbtReferencia"
        Me.rbtReferencia.Size = New System.Drawing.Size(175, 21)
        Me.rbtReferencia.TabIndex = 10
        Me.rbtReferencia.Text = "Acceso por Referencia"
        Me.rbtReferencia.UseVisualStyleBackColor = True
        '
        'AvisoRatDom
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(671, 217)
        Me.Controls.Add(Me.rbtReferencia)
        Me.Controls.Add(Me.rbtCertificado)
        Me.Controls.Add(Me.txtDatosContribuyente)
        Me.Controls.Add(Me.lblPreproduccion)
        Me.Controls.Add(Me.btnCancelar)
        Me.Controls.Add(Me.btnAceptar)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblTituloModelo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AvisoRatDom"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Aviso Ratificación Domicilio"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTituloModelo As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnAceptar As System.Windows.Forms.Button
    Friend WithEvents btnCancelar As System.Windows.Forms.Button
    Friend WithEvents lblPreproduccion As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDatosContribuyente As System.Windows.Forms.Label
    Friend WithEvents rbtCertificado As System.Windows.Forms.RadioButton
    Friend WithEvents rbtReferencia As System.Windows.Forms.RadioButton
End Class
